// Written from its callers (SolicitudesCambioController): User.EsAdministrador() is the payroll
// administrator check of NominaAcceso.
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class UsuarioAdministrador
{
    public static bool EsAdministrador(this ClaimsPrincipal u) => NominaAcceso.EsAdmin(u);
}
