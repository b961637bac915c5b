/*
 * Serves the back-office JSON and HTML endpoints that let staff list, read, copy, save, delete and
 * set default PDF layouts for the COTIZACION and CONTRARECIBO document types. Storage and lookups
 * go to the layout service. Quote HTML comes from the quote PDF service, and receipt HTML comes
 * from the receipt template service. Most actions check the CrmConfiguracion.Plantillas permission
 * themselves, on top of the class-level attributes. Save normalizes the document type and mode,
 * and for advanced layouts it parses the Scriban body before anything is stored.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Scriban;

namespace EnlaceComercialPro.Modulos.Crm.Controllers
{
    /// <summary>
    /// Gestion de las plantillas PDF de un TipoDocumento (Cotizacion y Contrarecibo).
    /// Las acciones de duplicar/predeterminada/guardar/eliminar requieren POST + AntiForgeryToken.
    /// </summary>
    [Authorize(Policy = "Interno")]
    [Route("Crm/Plantillas")]
    [RequiresPermission("CrmConfiguracion.Plantillas", "CRM.Cotizaciones")]
    public class PlantillasDocController : Controller
    {
        /// <summary>
        /// Guardar upper-cases the incoming type before this exact-match lookup, so "contrarecibo"
        /// is accepted while any other value gets a 400.
        /// </summary>
        private static readonly string[] TiposSoportados = new[] { "COTIZACION", "CONTRARECIBO" };

        private readonly IPlantillaDocService _svc;
        private readonly ICotizacionPdfService _cotizPdf;
        private readonly IContraReciboTemplateService _crTpl;

        public PlantillasDocController(IPlantillaDocService svc, ICotizacionPdfService cotizPdf, IContraReciboTemplateService crTpl)
        {
            _svc = svc;
            _cotizPdf = cotizPdf;
            _crTpl = crTpl;
        }

        /// <summary>
        /// Falls back to "SISTEMA" when the identity has no name, so the service always receives a
        /// non-null user for audit fields.
        /// </summary>
        private string Usuario() => User.Identity?.Name ?? "SISTEMA";

        [HttpGet("")]
        public IActionResult Index()
        {
            ViewData["PageTitle"] = "Plantillas PDF";
            ViewData["NavSection"] = "crmcotizaciones";
            return View("Index");
        }

        [HttpGet("visual")]
        public IActionResult Visual()
        {
            // Adds an explicit check for the configuration permission on top of the class-level
            // permission attribute.
            if (!User.TienePermiso("CrmConfiguracion.Plantillas")) return Forbid();
            ViewData["PageTitle"] = "Plantillas PDF";
            ViewData["NavSection"] = "crmcotizaciones";
            return View("Visual");
        }

        [HttpGet("api/lista")]
        public async Task<IActionResult> Lista([FromQuery] string tipo = "COTIZACION")
        {
            // The type goes to the service exactly as received, without upper-casing, and defaults
            // to COTIZACION only when the query omits it.
            var items = await _svc.ListarAsync(tipo);
            return Json(new { ok = true, rows = items });
        }

        [HttpGet("api/{id:int}")]
        public async Task<IActionResult> Get(int id)
        {
            var p = await _svc.GetAsync(id);
            if (p == null) return NotFound(new { ok = false, error = "Plantilla no encontrada." });
            return Json(new { ok = true, plantilla = p });
        }

        /// <summary>Devuelve el HTML Scriban EDITABLE para TODOS los modos. En modo
        ///   ASISTIDO se deriva de la config SIN guardar.</summary>
        [HttpGet("api/{id:int}/html-editable")]
        public async Task<IActionResult> HtmlEditable(int id)
        {
            if (!User.TienePermiso("CrmConfiguracion.Plantillas")) return Forbid();
            var p = await _svc.GetAsync(id);
            if (p == null) return NotFound(new { ok = false, error = "Plantilla no encontrada." });

            // A receipt is always reported as AVANZADO. A stored body is used only when the layout
            // is advanced and non-blank; otherwise the service's built-in default template is
            // returned.
            if (string.Equals(p.TipoDocumento, "CONTRARECIBO", StringComparison.OrdinalIgnoreCase))
            {
                var crHtml = string.Equals(p.Modo, "AVANZADO", StringComparison.OrdinalIgnoreCase)
                             && !string.IsNullOrWhiteSpace(p.HtmlScriban)
                    ? p.HtmlScriban
                    : _crTpl.PlantillaDefault;
                return Json(new { ok = true, modo = "AVANZADO", html = crHtml });
            }
            if (!string.Equals(p.TipoDocumento, "COTIZACION", StringComparison.OrdinalIgnoreCase))
                return Json(new { ok = false, error = "Solo plantillas de Cotización / Contrarecibo tienen HTML editable." });

            // A quote with an advanced, non-blank body returns that body unchanged. Otherwise the
            // HTML is derived from ConfigJSON by the quote PDF service without saving, and the
            // stored mode is reported so the client knows where the HTML came from.
            string html = string.Equals(p.Modo, "AVANZADO", StringComparison.OrdinalIgnoreCase)
                && !string.IsNullOrWhiteSpace(p.HtmlScriban)
                ? p.HtmlScriban
                : _cotizPdf.HtmlEditableAsistida(p.ConfigJSON);
            return Json(new { ok = true, modo = p.Modo, html });
        }

        [ValidateAntiForgeryToken]
        [HttpPost("api/{id:int}/duplicar")]
        public async Task<IActionResult> Duplicar(int id)
        {
            if (!User.TienePermiso("CrmConfiguracion.Plantillas")) return Forbid();
            var o = await _svc.GetAsync(id);
            if (o == null) return NotFound(new { ok = false, error = "Plantilla no encontrada." });
            // Keeps at most 100 characters before adding the 8-character " (copia)" suffix, so a
            // 120-character name becomes 108 characters.
            var nomBase = o.Nombre.Length > 100 ? o.Nombre.Substring(0, 100) : o.Nombre;
            // The copy carries over type, mode, config, body and active flag, but is sent with no
            // id and with the default flag set to false.
            var nuevo = new DocPlantillaReq
            {
                IdPlantilla = null,
                TipoDocumento = o.TipoDocumento,
                Nombre = nomBase + " (copia)",
                Modo = o.Modo,
                ConfigJSON = o.ConfigJSON,
                HtmlScriban = o.HtmlScriban,
                EsPredeterminada = false,
                Activa = o.Activa
            };
            var nuevoId = await _svc.GuardarAsync(nuevo, Usuario());
            return Json(new { ok = true, id = nuevoId });
        }

        [ValidateAntiForgeryToken]
        [HttpPost("api/guardar")]
        public async Task<IActionResult> Guardar([FromBody] DocPlantillaReq req)
        {
            if (!User.TienePermiso("CrmConfiguracion.Plantillas")) return Forbid();
            if (string.IsNullOrWhiteSpace(req.Nombre))
                return BadRequest(new { ok = false, error = "El nombre de la plantilla es obligatorio." });

            // A blank type becomes COTIZACION, and upper-casing makes the stored value match the
            // form checked just below.
            req.TipoDocumento = string.IsNullOrWhiteSpace(req.TipoDocumento)
                ? "COTIZACION"
                : req.TipoDocumento.ToUpperInvariant();
            if (Array.IndexOf(TiposSoportados, req.TipoDocumento) < 0)
                return BadRequest(new { ok = false, error = "Tipo de documento no soportado." });

            // A missing or unknown mode is silently turned into ASISTIDO rather than rejected, so
            // a request with mode "manual" is saved as assisted and its Scriban body skips
            // validation.
            req.Modo = (req.Modo ?? "ASISTIDO").ToUpperInvariant();
            if (req.Modo != "ASISTIDO" && req.Modo != "AVANZADO")
                req.Modo = "ASISTIDO";

            // Solo en Avanzado se valida el cuerpo Scriban; en Asistido será generado.
            if (req.Modo == "AVANZADO")
            {
                if (string.IsNullOrWhiteSpace(req.HtmlScriban))
                    return BadRequest(new { ok = false, error = "La plantilla avanzada está vacía." });
                // Only syntax is checked here; nothing is rendered, so problems that show up only
                // when the template runs are not caught. Parser messages are joined one per line
                // in the error.
                var tpl = Template.Parse(req.HtmlScriban);
                if (tpl.HasErrors)
                    return BadRequest(new { ok = false, error = "Error Scriban en la plantilla:\n" + string.Join("\n", tpl.Messages) });
            }

            int id;
            // A KeyNotFoundException from the service becomes a 404 carrying its message; any
            // other exception is not caught here.
            try { id = await _svc.GuardarAsync(req, Usuario()); }
            catch (KeyNotFoundException ex)
            {
                return NotFound(new { ok = false, error = ex.Message });
            }
            // The flag is true when the request targeted an existing id but the service returned a
            // different one. For example, IdPlantilla 7 saved as id 12 means a new record was
            // written instead of an update.
            return Json(new { ok = true, id, copiaDeGlobal = (req.IdPlantilla is > 0 && req.IdPlantilla != id) });
        }

        [ValidateAntiForgeryToken]
        [HttpPost("api/{id:int}/predeterminada")]
        public async Task<IActionResult> Predeterminada(int id)
        {
            if (!User.TienePermiso("CrmConfiguracion.Plantillas")) return Forbid();
            // The id goes straight to the service with no lookup here, and the response reports ok
            // whenever the call returns without throwing.
            await _svc.SetPredeterminadaAsync(id, Usuario());
            return Json(new { ok = true });
        }

        [ValidateAntiForgeryToken]
        [HttpPost("api/{id:int}/eliminar")]
        public async Task<IActionResult> Eliminar(int id)
        {
            if (!User.TienePermiso("CrmConfiguracion.Plantillas")) return Forbid();
            // Same pattern as setting the default: no existence check here, and ok means only that
            // the service call did not throw.
            await _svc.EliminarAsync(id);
            return Json(new { ok = true });
        }

        // Previsualiza a PARTIR DE LA CONFIG ACTUAL del editor (live preview): el front
        // manda la ConfigJSON editada y devolvemos el mismo HTML que el PDF renderiza,
        // sin guardar nada.
        public class PreviewReq
        {
            /// <summary>
            /// Tipo defaults to COTIZACION when null. ConfigJSON is the unsaved editor state, and
            /// it may be null.
            /// </summary>
            public string? Tipo { get; set; }
            public string? ConfigJSON { get; set; }
        }
        public class PreviewHtmlReq
        {
            public string? Tipo { get; set; }
            public string? Html { get; set; }
        }

        [ValidateAntiForgeryToken]
        [HttpPost("api/preview")]
        public IActionResult Preview([FromBody] PreviewReq req)
        {
            // Any type other than COTIZACION, compared after upper-casing, gets a fixed notice
            // page instead of a preview.
            if ((req?.Tipo ?? "COTIZACION").ToUpperInvariant() != "COTIZACION")
                return Content("<!doctype html><html><body style=\"font-family:Arial,sans-serif;padding:12px;color:#64748b\">" +
                    "Previsualización Contrarecibo no aplica en configuración HTML (Scriban backend).</body></html>", "text/html; charset=utf-8");
            // The config is passed as received, null included, and the quote service's HTML is
            // returned as a UTF-8 HTML page.
            return Content(_cotizPdf.PreviewHtml(req?.ConfigJSON), "text/html; charset=utf-8");
        }

        [ValidateAntiForgeryToken]
        [HttpPost("api/preview-html")]
        public async Task<IActionResult> PreviewHtml([FromBody] PreviewHtmlReq req)
        {
            if (!User.TienePermiso("CrmConfiguracion.Plantillas")) return Forbid();
            // A null request or type is treated as COTIZACION.
            var tipo = (req?.Tipo ?? "COTIZACION").ToUpperInvariant();
            if (tipo == "CONTRARECIBO")
            {
                // The receipt service renders the posted HTML as is, so a null body reaches it
                // unchanged.
                var html = await _crTpl.RenderPreviewHtmlAsync(req?.Html);
                return Content(html, "text/html; charset=utf-8");
            }
            if (tipo != "COTIZACION")
                return Content("<!doctype html><html><body style=\"font-family:Arial,sans-serif;padding:12px;color:#64748b\">" +
                    "Preview de tipo no soportado.</body></html>", "text/html; charset=utf-8");
            // Unlike the receipt branch, a null body is replaced with an empty string before the
            // quote service renders it.
            return Content(_cotizPdf.PreviewHtmlTemplate(req?.Html ?? ""), "text/html; charset=utf-8");
        }

        /// <summary>Plantilla maestra Scriban con la que se inicia un documento NUEVO en modo AVANZADO.
        ///   Solo aplica a CONTRARECIBO: la predeterminada avanzada si existe, si no la plantilla de dos segmentos.</summary>
        [HttpGet("api/plantilla-base")]
        public async Task<IActionResult> PlantillaBase([FromQuery] string? tipo)
        {
            if (!User.TienePermiso("CrmConfiguracion.Plantillas")) return Forbid();
            // A missing type becomes an empty string, which fails the check below and returns the
            // not-configured error.
            var t = (tipo ?? "").ToUpperInvariant();
            if (t != "CONTRARECIBO")
                return Json(new { ok = false, error = "Plantilla base Cotización tipo Scriban no configurada." });

            // The stored default receipt layout wins only when it is advanced and has a non-blank
            // body.
            var pred = await _svc.ResolverPredeterminadaAsync("CONTRARECIBO");
            if (pred is not null && string.Equals(pred.Modo, "AVANZADO", StringComparison.OrdinalIgnoreCase)
                && !string.IsNullOrWhiteSpace(pred.HtmlScriban))
                return Json(new { ok = true, id = pred.IdPlantilla, nombre = pred.Nombre, html = pred.HtmlScriban });

            // A null id tells the client this HTML is the built-in default rather than a stored
            // layout.
            return Json(new { ok = true, id = (int?)null, nombre = "Plantilla maestra Contrarecibo", html = _crTpl.PlantillaDefault });
        }
    }
}
