/*
 * Serves the internal trips page at GET tms/viajes behind the Interno policy and the module and
 * TMS permission filters, and sets the menu key for the layout.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Tms.Controllers
{
    [Authorize(Policy = "Interno")]
    [Route("tms")]
    [RequiresModule("MOD_TMS", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
    [RequiresPermission("TMS")]
    public class TmsPageController : Controller
    {
        [HttpGet("viajes")]
        public IActionResult Viajes()
        {
            ViewData["menu"] = "tms-viajes";
            return View("Viajes");
        }
    }
}
