/*
 * The request's session as the supplier portal reads it (PortalProveedorController): the company
 * key EmpresaCookieMiddleware resolved for the request, and dropping the cached per-user session
 * state (EstadoSesionUsuariosCache) after a login is created, changed or switched. Written from
 * its callers.
 */
namespace EnlaceComercialPro.Services;

public static class CurrentSessionMiddleware
{
    public static string? GetEmpresaKey(HttpContext ctx) => ctx.GetEmpresaId();

    public static void InvalidarCaches() => EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadoSesionUsuariosCache.Limpiar();
}
