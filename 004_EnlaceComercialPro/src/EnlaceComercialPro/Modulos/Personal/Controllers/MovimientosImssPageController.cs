/*
 * Serves the validator page behind the Interno policy, the listed modules and the
 * ValidadorSua.Movimientos permission.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;

namespace EnlaceComercialPro.Modulos.Personal.Controllers
{
    // Pantallas del Validador SUA (movimientos IMSS); el API está en MovimientosImssController.
    [Authorize(Policy = "Interno")]
    [Route("movimientos-imss")]
    [RequiresModule("MOD_SUA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
    [RequiresPermission("ValidadorSua.Movimientos")]
    public class MovimientosImssPageController : Controller
    {
        [HttpGet("")]
        public IActionResult Index()
        {
            // MenuActive selects the menu entry; the view is named explicitly because it is not
            // Index.
            ViewData["MenuActive"] = "MovimientosImss";
            return View("MovimientosImss");
        }
    }
}
