/*
 * Written from its caller (Personal's RrhhNominaEmpresaController): whether a user may work on a
 * payroll company, by the rule NominaAcceso applies to the payroll selection, and only while the
 * company is not inactive in CentroEmpresas under the given system key.
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class NominaEmpresaCatalogAcceso
{
    public static Task<bool> UserCanAccessAsync(this INominaEmpresaCatalog catalog, ClaimsPrincipal user, string db, string sistema)
        => Task.FromResult(NominaAcceso.Permitido(user, db)
            && EnlaceComercialPro.Services.Maestra.CentroEmpresas.Instancia?.EsInactiva(sistema, db) != true);
}
