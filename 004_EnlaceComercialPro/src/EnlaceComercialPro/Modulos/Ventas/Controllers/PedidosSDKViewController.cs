/*
 * Sets up two controllers with the same gates: the "Interno" authorization policy plus module and
 * permission attributes. The API controller at api/pedidos-sdk is declared partial with an empty
 * body, and the view controller serves the staff page for these orders.
 */
using System.Xml.Serialization;
using Dapper;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Antiforgery;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

/// <summary>
/// API para gestión de Pedidos SDK (multi-empresa SQL Server)
/// </summary>
[Route("api/pedidos-sdk")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_PEDIDOS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("PedidosSDK", "FacturasSDK")]
public partial class PedidosSDKController : ControllerBase
{
}

/// <summary>
/// Vista para Pedidos SDK (multi-empresa SQL Server)
/// </summary>
[Route("api/EnlaceComercialPro/pedidos-sdk")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_PEDIDOS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("PedidosSDK", "FacturasSDK")]
public class PedidosSDKViewController : Controller
{
    /// <summary>
    /// The empty template binds Index to the controller's route root, so GET
    /// api/EnlaceComercialPro/pedidos-sdk reaches it with no extra segment.
    /// </summary>
    [HttpGet("")]
    public IActionResult Index()
    {
        // With no view name given, MVC looks up the view by the action name, Index.
        return View("~/Views/EnlaceComercialPro/PedidosSDK.cshtml");
    }
}
