/*
 * Returns the HerramientasMasivas Razor view from a fixed app-relative path when the route root
 * gets a GET request.
 */
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/EnlaceComercialPro/herramientas-masivas")]
    [ApiController]
    public class HerramientasMasivasViewController : Controller
    {
        [HttpGet("")]
        public IActionResult Index()
        {
            return View("~/Views/EnlaceComercialPro/HerramientasMasivas.cshtml");
        }
    }
}
