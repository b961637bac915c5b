/*
 * Declares a controller under the cotizaciones-sdk API route whose one method renders a fixed
 * Razor view by its full path.
 */
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/EnlaceComercialPro/cotizaciones-sdk")]
    [ApiController]
    public class CotizacionesSDKViewController : Controller
    {
        /// <summary>
        /// NonAction keeps MVC from treating Index as an action, so the HttpGet attribute maps no
        /// endpoint.
        /// </summary>
        [NonAction]
        [HttpGet("")]
        public IActionResult Index()
        {
            // The app-relative tilde path skips the default Views/ControllerName view lookup.
            return View("~/Views/EnlaceComercialPro/CotizacionesSDK.cshtml");
        }
    }
}
