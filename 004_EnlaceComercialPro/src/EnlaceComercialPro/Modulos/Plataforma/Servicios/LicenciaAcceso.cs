/*
 * Decides who may manage the license and who may see sales suggestions. Setup mode or an invalid
 * license opens management to anyone, even anonymous users. Otherwise both checks need the
 * open-access rule or an admin role.
 */
using System.Security.Claims;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Compuertas de la pantalla de licencia: en instalación o con licencia
/// inválida cualquiera la gestiona; si no, sólo administración.
/// </summary>
public static class LicenciaAcceso
{
    /// <summary>
    /// True only for an authenticated user in the Administrador, SuperAdmin or Developer role.
    /// </summary>
    private static bool EsAdmin(HttpContext ctx) =>
        ctx.User?.Identity?.IsAuthenticated == true &&
        (ctx.User.IsInRole(RolKeys.Administrador)
         || ctx.User.IsInRole(RolKeys.SuperAdmin)
         || ctx.User.IsInRole(RolKeys.Developer));

    /// <summary>Ver y gestionar la licencia: libre en instalación o con licencia inválida; si no, administración.</summary>
    public static bool PuedeGestionar(HttpContext ctx, AppStateService st) =>
        st.IsSetupMode || st.IsLicenseInvalid || LicenciaReglas.AccesoAbierto(ctx) || EsAdmin(ctx);

    /// <summary>Las sugerencias de venta: administración, o cualquiera con el acceso abierto.</summary>
    public static bool PuedeVerSugerencias(HttpContext ctx) =>
        LicenciaReglas.AccesoAbierto(ctx) || EsAdmin(ctx);
}
