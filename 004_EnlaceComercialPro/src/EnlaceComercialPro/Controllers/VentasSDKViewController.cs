/*
 * Returns the VentasSDK Razor view from a fixed application-relative path, inside a controller
 * that carries API routing.
 */
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers;

[Route("api/EnlaceComercialPro/ventas-sdk")]
[ApiController]
public class VentasSDKViewController : Controller
{
    [NonAction]
    [HttpGet("")]
    public IActionResult Index()
    {
        return View("~/Views/EnlaceComercialPro/VentasSDK.cshtml");
    }
}
