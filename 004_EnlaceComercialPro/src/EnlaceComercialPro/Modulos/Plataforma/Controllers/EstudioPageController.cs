/*
 * Serves three admin-only HTML pages under api/EnlaceComercialPro. The two studio modes share the
 * Estudio helper, which sets the page title and the solution name before rendering the view it is
 * given. The AI-usage page renders an empty shell whose figures the browser fetches afterwards.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    // ============================================================================
    // EstudioPageController
    // ----------------------------------------------------------------------------
    // Controlador DELGADO para el botón "Abrir estudio" del header. Tiene DOS
    // acciones separadas, cada una aterriza en su propia vista:
    //   - /api/EnlaceComercialPro/estudio-designer   → VistaEstudioDesigner.cshtml
    //   - /api/EnlaceComercialPro/estudio-asistente  → VistaEstudioAsistente.cshtml
    // Autorización por rol: Admin/SuperAdmin/Administrador.
    // ============================================================================
    [Authorize]
    [Route("api/EnlaceComercialPro")]
    public class EstudioPageController : Controller
    {
        // GET /api/EnlaceComercialPro/estudio-designer
        [HttpGet("estudio-designer")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult VistaEstudioDesigner() => Estudio("~/Modulos/Plataforma/Vistas/VistaEstudioDesigner.cshtml");

        // GET /api/EnlaceComercialPro/estudio-asistente
        [HttpGet("estudio-asistente")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult VistaEstudioAsistente() => Estudio("~/Modulos/Plataforma/Vistas/VistaEstudioAsistente.cshtml");

        // Estadístico de uso de IA. Pinta la página y deja que el cliente pida los
        // datos a /api/ia-usage/resumen.
        [HttpGet("uso-ia")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult VistaUsoIa()
        {
            // Does not go through the Estudio helper, so ViewBag.Solucion is not set when this
            // view renders.
            ViewData["Title"] = "Uso de IA";
            return View("~/Modulos/Plataforma/Vistas/UsoIa.cshtml");
        }

        /// <summary>
        /// Both studio actions pass an app-relative "~/" path, so MVC loads that exact file instead
        /// of searching the controller's conventional view folders.
        /// </summary>
        private IActionResult Estudio(string vista)
        {
            ViewData["Title"] = "Estudio";
            // Set before View(...) so the studio view can read it from the shared ViewData
            // dictionary while rendering.
            ViewBag.Solucion = "EnlaceComercialPro";

            return View(vista);
        }
    }
}
