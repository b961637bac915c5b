/*
 * Returns the ProductosSDK Razor view from a fixed app-relative path when the route root gets a
 * GET request.
 */
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/EnlaceComercialPro/productos-sdk")]
    [ApiController]
    public class ProductosSDKViewController : Controller
    {
        [HttpGet("")]
        public IActionResult Index()
        {
            return View("~/Views/EnlaceComercialPro/ProductosSDK.cshtml");
        }
    }
}
