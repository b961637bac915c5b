/*
 * Serves the knowledge base under Crm/Kb as one page plus JSON endpoints that pass every read,
 * save and delete to the injected IKbService. Method-level policies combine with the class-level
 * read policy, so both must pass: article saves also need write rights, while category changes and
 * all deletions need admin rights. Every POST also requires an antiforgery token. Input checks run
 * here before the service is called, and the service's rows or ids are returned with an ok flag.
 */
using System;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Kb;
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    /// <summary>Gestión de categorías y artículos de la KB, embebida en Help Desk. Mismo gating que
    /// HelpDeskController (la KB vive dentro del módulo Help Desk). Política a nivel de controlador para
    /// que también gatee las rutas JSON; lectura con Crm.HelpDeskRead, escritura de artículos con
    /// Crm.HelpDeskWrite, y categorías y eliminaciones con Crm.HelpDeskAdmin.</summary>
    [Authorize(Policy = "Crm.HelpDeskRead")]
    [Route("Crm/Kb")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CrmHelpDesk.Tickets")]
    public class KbController : Controller
    {
        /// <summary>
        /// Injected through the constructor; every action reaches data only through this service.
        /// </summary>
        private readonly IKbService _svc;

        public KbController(IKbService svc)
        {
            _svc = svc;
        }

        /// <summary>
        /// Falls back to an empty string when the identity has no name, so the service never
        /// receives null; only article saves use it.
        /// </summary>
        private string Usuario()
        {
            return User.Identity?.Name ?? "";
        }

        [HttpGet("")]
        public IActionResult Index()
        {
            ViewData["Title"] = "Knowledge Base";
            ViewData["SubMenu"] = "CrmKb";
            return View("~/Views/Crm/Kb/Index.cshtml");
        }

        [HttpGet("api/categorias")]
        public async Task<IActionResult> ListarCategorias([FromQuery] bool soloActivas = false)
        {
            // soloActivas defaults to false, so leaving out the query parameter asks for all
            // categories, inactive ones included.
            var rows = await _svc.ListarCategoriasAsync(soloActivas);
            return Json(new { ok = true, rows });
        }

        [HttpPost("api/categorias/guardar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarCategoria([FromBody] KbCategoriaDto req)
        {
            // Only the name is checked here; any other rules for the category are left to the
            // service.
            if (string.IsNullOrWhiteSpace(req.Nombre))
                return BadRequest(new { ok = false, error = "" });

            var idCategoria = await _svc.GuardarCategoriaAsync(req);
            return Json(new { ok = true, idCategoria });
        }

        [HttpPost("api/categorias/{id:int}/eliminar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarCategoria(int id)
        {
            // Returns ok without checking whether the id existed; any exception thrown by the
            // service propagates unchanged.
            await _svc.EliminarCategoriaAsync(id);
            return Json(new { ok = true });
        }

        [HttpGet("api/articulos")]
        public async Task<IActionResult> ListarArticulos([FromQuery] int? idCategoria, [FromQuery] bool soloPublicados = false, [FromQuery] string texto = null)
        {
            // All three filters are optional; a null idCategoria or texto is passed on unchanged
            // for the service to interpret.
            var rows = await _svc.ListarArticulosAsync(idCategoria, soloPublicados, texto);
            return Json(new { ok = true, rows });
        }

        [HttpGet("api/articulos/{id:int}")]
        public async Task<IActionResult> GetArticulo(int id)
        {
            var articulo = await _svc.GetArticuloAsync(id);
            // A null from the service becomes a bare 404 with no ok flag, unlike the other
            // endpoints.
            if (articulo == null)
                return NotFound();
            return Json(new { ok = true, articulo });
        }

        [HttpPost("api/articulos/guardar")]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarArticulo([FromBody] KbArticuloDto req)
        {
            // Checks run in order and the first failure returns 400: a title is required, at most
            // 200 characters (201 is rejected), and an optional summary may have at most 500.
            if (string.IsNullOrWhiteSpace(req.Titulo))
                return BadRequest(new { ok = false, error = "" });
            if (req.Titulo.Length > 200)
                return BadRequest(new { ok = false, error = "" });
            if (req.Resumen != null && req.Resumen.Length > 500)
                return BadRequest(new { ok = false, error = "" });

            // The current user's name goes to the service along with the DTO.
            var idArticulo = await _svc.GuardarArticuloAsync(req, Usuario());
            return Json(new { ok = true, idArticulo });
        }

        [HttpPost("api/articulos/{id:int}/eliminar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarArticulo(int id)
        {
            // Requires admin rights even though saving an article only needs write rights.
            await _svc.EliminarArticuloAsync(id);
            return Json(new { ok = true });
        }
    }
}
