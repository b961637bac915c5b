/*
 * Serves the quotes page view at the cotizaciones-sdk route to callers who meet the Interno policy
 * and the listed module and permission attributes.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

[Route("api/EnlaceComercialPro/cotizaciones-sdk")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_COTIZACIONES_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("CotizacionesSDK", "PedidosSDK", "FacturasSDK")]
public class CotizacionesSDKViewController : Controller
{
    [HttpGet("")]
    public IActionResult Index() => View("~/Views/EnlaceComercialPro/CotizacionesSDK.cshtml");
}
