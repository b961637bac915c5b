/*
 * Answers GET on buzon-oc by rendering one Razor view, once the class attributes let the request
 * through.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

[Authorize(Policy = "Interno")]
[Route("buzon-oc")]
[RequiresModule("MOD_CONVERTIDOR", new[] { "MOD_FACTURAS_SDK", "MOD_COMERCIAL" }, SoloLicencia = true)]
[ModuloActivo("MOD_BUZON_OC")]
[RequiresPermission("Convertidor", "FacturasSDK")]
public class BuzonOCPageController : Controller
{
    // The tilde path bypasses default view lookup, and ClientePage reaches that view through
    // ViewData.
    [HttpGet("")]
    public IActionResult Index() { ViewData["ClientePage"] = "buzon-oc"; return View("~/Modulos/Ventas/Views/BuzonOCPage.cshtml"); }
}
