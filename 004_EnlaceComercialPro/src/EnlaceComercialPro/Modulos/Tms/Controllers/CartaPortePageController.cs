/*
 * Serves the Carta Porte pages under the cartaporte route for internal users who have at least one
 * of the listed modules. Each action only sets the page title and returns a view by explicit path.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

/// <summary>Página de Carta Porte por vehículo (Autotransporte / Marítimo).</summary>
[Authorize(Policy = "Interno")]
[Route("cartaporte")]
[RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL", "MOD_TMS")]
public class CartaPortePageController : Controller
{
    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Carta Porte por vehículo";
        return View("~/Modulos/Tms/Views/CartaPorte/Index.cshtml");
    }

    /// <summary>
    /// The sdk subpath shows the Carta Porte invoice list view rather than the per-vehicle page.
    /// </summary>
    [HttpGet("sdk")]
    public IActionResult ListaSdk()
    {
        ViewData["Title"] = "Factura SDK — Carta Porte";
        return View("~/Modulos/Tms/Views/CartaPorte/Lista.cshtml");
    }
}
