/*
 * Returns the style-guide page only to users who pass both the Interno policy and one of the three
 * admin roles, because stacked Authorize attributes must all succeed.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    // ============================================================================
    // GuiaEstiloController
    // ----------------------------------------------------------------------------
    // Sirve la guía interna de componentes y estilos visuales del Estudio.
    //
    // Autorización: política Interno y rol Admin/SuperAdmin/Administrador.
    // ============================================================================
    [Authorize(Policy = "Interno")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public class GuiaEstiloController : Controller
    {
        /// <summary>
        /// The leading slash makes this template absolute, and with no controller-level Route this
        /// attribute alone defines the URL; only GET is mapped.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/guia-estilo")]
        public IActionResult Index() => View("~/Modulos/Plataforma/Vistas/GuiaEstilo.cshtml");
    }
}
