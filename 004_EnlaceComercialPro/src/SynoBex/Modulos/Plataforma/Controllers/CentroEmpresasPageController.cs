/*
 * Serves the companies admin screen at a fixed path, only for the Admin, SuperAdmin and
 * Administrador roles, by rendering the CentroEmpresas/Index view.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace SynoBex.Modulos.Plataforma.Controllers
{
    /// <summary>
    /// Ruta limpia para la pantalla del CentroEmpresas (/admin/centro-empresas).
    /// </summary>
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
public class CentroEmpresasPageController : Controller
{
    [HttpGet("admin/centro-empresas")]
    public IActionResult Index()
    {
        // Views/CentroEmpresas/Index.cshtml  → render como "CentroEmpresas/Index"
        return View("CentroEmpresas/Index");
    }

}
}
