/*
 * Serves the Razor pages for invoicing, payments, reports and the PDF-to-XML converter under
 * "api/EnlaceComercialPro", setting each page's title through ViewData. The class-level
 * [Authorize] requires a signed-in user for every action. Invoicing and payments also require the
 * "Interno" policy, and each action adds its own permission check.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

[Authorize]
[Route("api/EnlaceComercialPro")]
public class FacturacionPageController : Controller
{
    [Authorize(Policy = "Interno")]
    [HttpGet("facturas-sdk")]
    [RequiresPermission("FacturasSDK")]
    public IActionResult FacturasSDK()
    {
        // Renders the same view that FacturacionController.Index returns.
        ViewData["Title"] = "Autofacturación";
        return View("~/Modulos/Facturacion/Views/FacturacionPage.cshtml");
    }

    [Authorize(Policy = "Interno")]
    [RequiresPermission("PagosSDK")]
    [HttpGet("pagos-sdk")]
    public IActionResult PagosSDK()
    {
        ViewData["Title"] = "Pagos (Open Pay)";
        return View("~/Modulos/Facturacion/Views/PagosPage.cshtml");
    }

    /// <summary>
    /// No "Interno" policy here, so any signed-in user with this permission can open the reports
    /// page.
    /// </summary>
    [HttpGet("reportes")]
    [RequiresPermission("Reportes.Resumen")]
    public IActionResult Reportes()
    {
        ViewData["Title"] = "Reportes";
        return View("~/Modulos/Facturacion/Views/ReportesPage.cshtml");
    }

    /// <summary>
    /// The converter is also gated by module attributes with the listed module codes, on top of its
    /// permission check.
    /// </summary>
    [ModuloActivo("MOD_CONVERTIDOR_GRP")]
    [HttpGet("convertidor")]
    [RequiresModule("MOD_CONVERTIDOR", "MOD_COMERCIAL")]
    [RequiresPermission("Convertidor")]
    public IActionResult VistaConvertidor()
    {
        ViewData["Title"] = "Convertidor PDF a XML";
        return View("~/Modulos/Facturacion/Views/ConvertidorPage.cshtml");
    }
}
