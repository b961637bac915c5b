/*
 * The two tool pages of the product module (moved here from ProductosSDKController.Documentos.cs, whose
 * other members don't compile yet): each asks for its precompiled view by the path it is
 * registered under.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

/// <summary>
/// Vista para gestión de productos de Aspel SAE.
/// </summary>
[Route("api/EnlaceComercialPro/productos-sdk")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("ProductosSDK")]
public class ProductosSDKViewController : Controller
{
    /// <summary>
    /// The empty template serves the page at the controller's base route.
    /// </summary>
    [HttpGet("")]
    public IActionResult Index()
    {
        return View("~/Modulos/Inventarios/Views/ProductosSDK.cshtml");
    }
}

/// <summary>
/// Controlador para las vistas de herramientas masivas
/// </summary>
[Route("api/EnlaceComercialPro/herramientas-masivas")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("ProductosSDK")]
public class HerramientasMasivasViewController : Controller
{
    /// <summary>
    /// The empty template serves the page at the controller's base route.
    /// </summary>
    [HttpGet("")]
    public IActionResult Index()
    {
        return View("~/Modulos/Inventarios/Views/HerramientasMasivas.cshtml");
    }
}
