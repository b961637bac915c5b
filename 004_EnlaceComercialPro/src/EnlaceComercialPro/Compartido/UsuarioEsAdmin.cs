// Written from its callers (ExpedientesPersonalController.Catalogos): User.EsAdmin() is the
// administrator check of NominaAcceso, as UsuarioAdministrador.EsAdministrador.
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class UsuarioEsAdmin
{
    public static bool EsAdmin(this ClaimsPrincipal u) => NominaAcceso.EsAdmin(u);
}
