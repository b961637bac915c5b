/*
 * Pairs an empty partial API controller with a view controller whose single action renders a page.
 */
using System;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using EnlaceComercialPro.Filters;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

public partial class VentasSDKController : ControllerBase
{
}

/// <summary>
/// Controlador MVC para las vistas de Ventas SDK.
/// </summary>
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_VENTAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("VentasSDK", "PedidosSDK", "FacturasSDK")]
[Route("api/EnlaceComercialPro/ventas-sdk")]
public class VentasSDKViewController : Controller
{
    /// <summary>
    /// The empty template maps GET on the class route itself to this action.
    /// </summary>
    [HttpGet("")]
    public IActionResult Index()
    {
        // With no name given, MVC resolves the view named after the action, Index.
        return View("~/Views/EnlaceComercialPro/VentasSDK.cshtml");
    }
}
