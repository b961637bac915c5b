/*
 * Index returns the Razor view at a fixed application-relative path instead of one found by
 * controller and action name.
 */
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/EnlaceComercialPro/pedidos-sdk")]
    [ApiController]
    public class PedidosSDKViewController : Controller
    {
        [NonAction]
        [HttpGet("")]
        public IActionResult Index()
        {
            return View("~/Views/EnlaceComercialPro/PedidosSDK.cshtml");
        }
    }
}
