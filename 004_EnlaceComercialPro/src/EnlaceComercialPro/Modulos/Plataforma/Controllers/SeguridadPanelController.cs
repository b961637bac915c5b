/*
 * Serves the security monitoring view at /Seguridad and /Seguridad/Monitoreo to users who hold any
 * of the three admin roles.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [Route("Seguridad")]
    public class SeguridadPanelController : Controller
    {
        [HttpGet(""), HttpGet("Monitoreo")]
        public IActionResult Monitoreo()
        {
            return View();
        }
    }
}
