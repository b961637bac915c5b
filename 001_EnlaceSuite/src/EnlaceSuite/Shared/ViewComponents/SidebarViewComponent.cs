/*
 * Builds the sidebar menu on each render from a fixed list and drops entries the user lacks
 * permission for. It then flags each remaining entry that has a URL: stub when it belongs to an
 * app other than the current one, and active when the current URL starts with its URL. The context
 * provider supplies the current URL, app and permissions, and the flagged list goes to the view.
 */
using EnlaceSuite.Shared.Models;
using EnlaceSuite.Shared.Services;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceSuite.Shared.ViewComponents;

public class SidebarViewComponent : ViewComponent
{
    private readonly ISuiteContextProvider _ctx;

    public SidebarViewComponent(ISuiteContextProvider ctx) => _ctx = ctx;

    public IViewComponentResult Invoke()
    {
        var items = ConstruirMenuBase();

        // Section headers require no permissions, so they stay even when every item under them is
        // filtered out.
        items = items.Where(VisiblePorPermisos).ToList();

        // Marcar activo y stub
        var urlActual = (_ctx.UrlActual ?? "").ToLowerInvariant();
        foreach (var item in items)
        {
            // Section headers have no Url, so they get neither flag.
            if (string.IsNullOrEmpty(item.Url)) continue;
            // For example, Facturas requires "ECP", so it is marked stub while the current app is
            // "CRM" (case ignored). A null current app makes every app-bound item a stub.
            if (!string.IsNullOrEmpty(item.AppRequiere) &&
                !string.Equals(item.AppRequiere, _ctx.AppActual, StringComparison.OrdinalIgnoreCase))
            {
                item.Stub = true;
            }
            var itemUrl = item.Url.ToLowerInvariant();
            // Lowering both sides makes the prefix test case-insensitive. The length check
            // excludes "/", which every URL starts with, so Inicio is never marked active.
            if (urlActual.StartsWith(itemUrl) && itemUrl.Length > 1)
                item.Activo = true;
        }

        return View(items);
    }

    private bool VisiblePorPermisos(SuiteMenuItem item)
    {
        // One matching permission is enough, compared case-insensitively.
        if (item.PermisosRequiere.Count == 0) return true;
        return item.PermisosRequiere.Any(p =>
            _ctx.Permisos.Contains(p, StringComparer.OrdinalIgnoreCase));
    }

    /// <summary>
    /// A new list per call keeps the Activo and Stub flags set in Invoke from carrying over between
    /// renders.
    /// </summary>
    private static List<SuiteMenuItem> ConstruirMenuBase() => new()
    {
        new() { Etiqueta = "Inicio",     Icono = "bi-house-door", Url = "/",         Clave = "Inicio" },
        new() { Seccion = "CRM" },
        new() { Etiqueta = "Pipeline",   Icono = "bi-handshake",       Url = "/api/EnlaceCRM/pipeline?tab=ventas",        Clave = "Pipeline",  AppRequiere = "CRM" },
        new() { Etiqueta = "HelpDesk",   Icono = "bi-ticket-detailed", Url = "/api/EnlaceCRM/pipeline?tab=helpdesk",      Clave = "HelpDesk",  AppRequiere = "CRM" },
        new() { Etiqueta = "Empresas",   Icono = "bi-building",        Url = "/api/EnlaceCRM/pipeline?tab=empresas",      Clave = "Empresas",  AppRequiere = "CRM" },
        new() { Etiqueta = "Cotizaciones", Icono = "bi-file-earmark-text", Url = "/api/EnlaceCRM/pipeline?tab=cotizaciones", Clave = "Cotizaciones", AppRequiere = "CRM" },
        new() { Etiqueta = "Pólizas",    Icono = "bi-shield-check",    Url = "/api/EnlaceCRM/pipeline?tab=polizas",       Clave = "Polizas",   AppRequiere = "CRM" },
        new() { Etiqueta = "Licencias",  Icono = "bi-key",             Url = "/api/EnlaceCRM/pipeline?tab=licencias",     Clave = "Licencias", AppRequiere = "CRM" },
        new() { Seccion = "Comercial" },
        new() { Etiqueta = "Facturas",   Icono = "bi-receipt",   Url = "/api/EnlaceComercialPro/facturas-sdk",  Clave = "FacturasSDK", AppRequiere = "ECP" },
        new() { Etiqueta = "Pagos",      Icono = "bi-cash-coin", Url = "/api/EnlaceComercialPro/pagos-sdk",     Clave = "PagosSDK",    AppRequiere = "ECP" },
        new() { Etiqueta = "Pedidos",    Icono = "bi-cart",      Url = "/api/EnlaceComercialPro/portal-pedidos", Clave = "Pedidos",    AppRequiere = "ECP" },
        new() { Seccion = "Administración" },
        new() { Etiqueta = "Configuración", Icono = "bi-gear",      Url = "/Configuracion", Clave = "Configuracion" },
        new() { Etiqueta = "Booking + Territorios", Icono = "bi-calendar-check", Url = "/F5/Admin", Clave = "BookingTerritorios", AppRequiere = "CRM" },
        new() { Etiqueta = "Mi Cuenta",     Icono = "bi-person-circle", Url = "/MiCuenta", Clave = "MiCuenta" },
        new() { Etiqueta = "Salir",         Icono = "bi-box-arrow-right", Url = "/Account/Logout", Clave = "Logout", Variant = "logout" },
    };
}
