/*
 * Serves the freight quote page under the fletes route. It adds a TMS permission requirement on
 * top of the internal-user policy and module checks.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

/// <summary>
/// Página del cotizador automático de fletes. Pertenece al ecosistema de TMS
/// y requiere el permiso 'TMS'.
/// </summary>
[Authorize(Policy = "Interno")]
[Route("fletes")]
[RequiresPermission("TMS")]
[RequiresModule("MOD_TMS", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
public class CotizadorFletesPageController : Controller
{
    /// <summary>
    /// The view is named by full path because it lives under the module's Views folder rather than
    /// the controller's default one.
    /// </summary>
    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Fletes — Cotizador";
        return View("~/Modulos/Tms/Views/Fletes/Index.cshtml");
    }
}
