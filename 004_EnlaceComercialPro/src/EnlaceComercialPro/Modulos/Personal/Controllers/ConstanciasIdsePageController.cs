/*
 * Serves one page: a GET to /constancias-idse sets a side-menu key and renders the module's view
 * by absolute path, once the class attributes have checked access.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Controllers
{
    /// <summary>
    /// Página de Constancias IDSE — sirve la vista MVC del módulo.
    /// La vista (.cshtml) vive físicamente junto al código de este módulo:
    ///   Modulos/Personal/Views/Reportes/ConstanciasIdsePage.cshtml
    /// Se comparte granularidad de acceso con ValidadorSua (permiso
    /// ValidadorSua.Constancias).
    /// </summary>
    [Authorize(Policy = "Interno")]
    [Route("constancias-idse")]
    [RequiresModule("MOD_SUA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
    [RequiresPermission("ValidadorSua.Constancias")]
    public class ConstanciasIdsePageController : Controller
    {
        /// <summary>
        /// The empty template joins the class route, so this action answers GET /constancias-idse
        /// itself.
        /// </summary>
        [HttpGet("")]
        public IActionResult Index()
        {
            // Resalta "Constancias IDSE" en el submenú lateral.
            ViewData["Opcion"] = "constanciasIdse";
            // The absolute path is needed because the default lookup searches
            // Views/ConstanciasIdsePage and Views/Shared, not the module's folder.
            return View("~/Modulos/Personal/Views/Reportes/ConstanciasIdsePage.cshtml");
        }
    }
}
