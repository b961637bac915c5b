using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

/// <summary>
/// Vista Cobros MP: listado de los cobros enviados por Mercado Pago.
/// </summary>
[Authorize(Policy = "Interno")]
[Route("cobros-mp")]
[RequiresModule("MOD_COBROS_MP", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("CobrosMP", "FacturasSDK")]
public class MercadoPagoPageController : Controller
{
    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Cobros MP";
        return View("~/Modulos/Finanzas/Views/CobrosMercadoPago.cshtml");
    }
}
