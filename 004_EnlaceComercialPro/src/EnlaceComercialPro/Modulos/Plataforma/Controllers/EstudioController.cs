/*
 * Exposes the report studio as a JSON and HTML API where every action hands its work to
 * EnlaceStudioReportService, or to EstudioIaServicio for AI drafting, and only shapes the HTTP
 * reply. The service's results map to status codes here: governance blocks and failed saves or
 * builds give 422, missing definitions or catalog entries give 404, and sources outside the
 * catalog give 400. Running a report feeds the query string and the caller's numeric id into the
 * service. Most actions route unexpected exceptions through Fallo, so clients get a generic 500
 * message and never exception details.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Files = EnlaceComercialPro.Web.Controllers;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    /// <summary>
    /// These class-level requirements apply to every action. The actions that add Authorize with
    /// Roles require both the Interno policy and one of those roles, because multiple Authorize
    /// attributes are combined.
    /// </summary>
    [ApiController]
    [Route("api/estudio")]
    [Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresModule("MOD_REPORTES_ECP", "MOD_COMERCIAL")]
    [EnlaceComercialPro.Filters.RequiresPermission("Reportes.Studio")]
    public class EstudioController : ControllerBase
    {
        /// <summary>
        /// Shared by every action except the two AI endpoints, which receive EstudioIaServicio per
        /// request through FromServices.
        /// </summary>
        private readonly EnlaceStudioReportService _studio;
        private readonly ILogger<EstudioController> _log;
        public EstudioController(EnlaceStudioReportService studio, ILogger<EstudioController> log) { _studio = studio; _log = log; }

        /// <summary>
        /// Reads the NameIdentifier claim first and falls back to "sub". A value that is not an
        /// integer yields null rather than an error, so "42" gives 42 while "abc" or a missing
        /// claim gives null, and the service is then called with no user.
        /// </summary>
        private int? CurrentUserId() { var v = User.FindFirst(ClaimTypes.NameIdentifier)?.Value ?? User.FindFirst("sub")?.Value; return int.TryParse(v, out var id) ? id : null; }

        /// <summary>
        /// Copies every query-string key, including "formato", into the report arguments. A
        /// repeated key is joined by StringValues.ToString, so ?a=1&amp;a=2 becomes "1,2". The
        /// result is never actually null despite the nullable type.
        /// </summary>
        private Dictionary<string, string>? Argumentos() => Request.Query.ToDictionary(k => k.Key, v => v.Value.ToString());

        /// <summary>
        /// Passes the exception, a location label and any extra data to Files.ErrorReporter.Log. It
        /// always replies 500 with a fixed message, so nothing from the exception reaches the
        /// client.
        /// </summary>
        private IActionResult Fallo(Exception ex, string donde, params object?[] datos) { Files.ErrorReporter.Log(_log, ex, donde, datos); return StatusCode(500, new { mensaje = "Error interno al gestionar el reporte." }); }

        [HttpGet("reportes")]
        public async Task<IActionResult> Reportes()
        {
            try
            {
                var lista = await _studio.ListarAsync();
                return Ok(lista);
            }
            catch (Exception ex) { return Fallo(ex, "ListarEstudio"); }
        }

        [HttpGet("reporte/{appKey}")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> Reporte(string appKey)
        {
            try
            {
                // The same execution path serves Vista. Only the response shape differs: JSON
                // here, HTML there.
                var r = await _studio.EjecutarAsync(appKey, Argumentos(), CurrentUserId());
                // A governance block is reported as 422 with the service's message instead of an
                // empty result set.
                if (r.BloqueadoPorGobernanza) return StatusCode(422, new { bloqueado = true, mensaje = r.Mensaje });
                return Ok(new
                {
                    nombre = r.Nombre,
                    columnas = r.Columns.Select(c => new { c.FieldName, c.Caption }),
                    filas = r.Rows,
                    meta = new { r.RowCount, r.Truncated, r.DurationMs, r.Validado, readOnly = true, auditado = true },
                    mensaje = r.Mensaje
                });
            }
            catch (Exception ex) { return Fallo(ex, "EjecutarReporteEstudio", appKey); }
        }

        [HttpGet("vista/{appKey}")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> Vista(string appKey)
        {
            try
            {
                // There is no governance check here. A blocked result is passed to the renderer
                // like any other.
                var r = await _studio.EjecutarAsync(appKey, Argumentos(), CurrentUserId());
                // A missing formato becomes an empty string, and RenderAuto picks the output from
                // that.
                var formato = Request.Query.TryGetValue("formato", out var f) ? f.ToString() : "";
                return Content(Files.ReporteRenderer.RenderAuto(r, formato), "text/html; charset=utf-8");
            }
            catch (Exception ex)
            {
                Files.ErrorReporter.Log(_log, ex, "VistaReporteEstudio", appKey);
                return Content("<div class='eduemp'>No se pudo obtener la información del reporte.</div>", "text/html; charset=utf-8");
            }
        }

        [HttpPost("validar")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> ValidarSql([FromBody] System.Text.Json.JsonElement body)
        {
            // Accepts the query text under "sql" and falls back to "sourcetext". JsonElement
            // lookups are case-sensitive, so "sourceText" is not matched. If neither key is
            // present, the text is empty.
            var sql = body.TryGetProperty("sql", out var s) ? s.GetString() : body.TryGetProperty("sourcetext", out var t) ? t.GetString() : "";
            var (ok, msg) = _studio.Validar(sql ?? "");
            // The audit runs after validation and records both passing and failing checks,
            // together with the reason.
            await _studio.AuditarValidacionAsync(sql ?? "", ok, msg, CurrentUserId());
            return Ok(new { ok, razon = msg });
        }

        [HttpPost("preview")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> Preview([FromBody] EnlaceStudioReportService.GuardarReporteDto dto)
        {
            try
            {
                // A missing or non-positive MaxRows becomes 500, so 0 gives 500 while 1200 stays
                // 1200. The arguments dictionary is always empty, so the preview uses only the
                // parameters declared in the DTO. The fixed 30 is passed as the next argument.
                var r = await _studio.PreviewAsync(dto.SourceText, dto.Params, new Dictionary<string, string>(), (dto.MaxRows == null || dto.MaxRows < 1) ? 500 : dto.MaxRows.Value, 30, CurrentUserId());
                if (r.BloqueadoPorGobernanza) return StatusCode(422, new { bloqueado = true, mensaje = r.Mensaje });
                return Ok(new { columnas = r.Columns.Select(c => new { c.FieldName, c.Caption }), filas = r.Rows, meta = new { r.RowCount, r.Truncated }, mensaje = r.Mensaje });
            }
            catch (Exception ex) { return Fallo(ex, "PreviewEstudio"); }
        }

        [HttpGet("definicion/{appKey}")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> Definicion(string appKey)
        {
            try
            {
                var d = await _studio.ObtenerDefinicionAsync(appKey);
                // A null definition means the appKey is unknown and produces 404.
                return d != null ? Ok(d) : NotFound(new { mensaje = "Reporte no encontrado." });
            }
            catch (Exception ex) { return Fallo(ex, "DefinicionReporteEstudio", appKey); }
        }

        [HttpPost("guardar")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> Guardar([FromBody] EnlaceStudioReportService.GuardarReporteDto dto)
        {
            try
            {
                var (ok, mensaje, appKey) = await _studio.GuardarAsync(dto, CurrentUserId());
                // On failure the reply carries only the message. No appKey is returned.
                return ok ? Ok(new { ok, mensaje, appKey }) : StatusCode(422, new { ok = false, mensaje });
            }
            catch (Exception ex) { return Fallo(ex, "GuardarReporteEstudio"); }
        }

        [HttpDelete("{appKey}")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> Eliminar(string appKey)
        {
            try
            {
                var ok = await _studio.EliminarAsync(appKey);
                // Replies 200 whichever result the service gives, so clients must read the ok flag
                // to tell success from failure.
                return Ok(new { ok });
            }
            catch (Exception ex) { return Fallo(ex, "EliminarReporteEstudio", appKey); }
        }

        [HttpGet("esquema/fuentes")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> Fuentes([FromQuery] string? q)
        {
            try { return Ok(await _studio.ListarFuentesAsync(q)); }
            catch (Exception ex) { return Fallo(ex, "FuentesEstudio"); }
        }

        [HttpGet("esquema/columnas")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> ColumnasFuente([FromQuery] string fuente)
        {
            try
            {
                // A null fuente is sent as an empty string. A null result means the source is not
                // in the approved catalog, and the client gets 400.
                var cols = await _studio.ColumnasDeFuenteAsync(fuente ?? "");
                return cols != null ? Ok(cols) : BadRequest(new { mensaje = "Fuente no permitida en el catálogo blanco." });
            }
            catch (Exception ex) { return Fallo(ex, "ColumnasFuenteEstudio", fuente); }
        }

        [HttpPost("construir")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> Construir([FromBody] EnlaceStudioReportService.ConstruirReporteDto m)
        {
            try
            {
                var (ok, msg, sql, prms) = await _studio.ConstruirAsync(m);
                if (!ok) return StatusCode(422, new { ok = false, mensaje = msg });
                // Renames the built parameters to nombre, dataType and defaultValue, and returns
                // the generated text as sourceText, ready to be sent back to preview or save.
                return Ok(new { ok = true, sourceText = sql, parametros = prms.Select(p => new { nombre = p.Nombre, dataType = p.DataType, defaultValue = p.DefaultValue }) });
            }
            catch (Exception ex) { return Fallo(ex, "ConstruirReporteEstudio"); }
        }

        [HttpPost("ia-generar")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> IaGenerar([FromBody] System.Text.Json.JsonElement body, [FromServices] EstudioIaServicio ia)
        {
            try
            {
                var pregunta = body.TryGetProperty("pregunta", out var pe) ? pe.GetString() ?? "" : "";
                var fuente = body.TryGetProperty("fuente", out var fe) ? fe.GetString() ?? "" : "";
                // Missing pregunta or fuente become empty strings. The service checks them,
                // because the reply below uses the status and body it chooses.
                var r = await ia.GenerarSqlAsync(pregunta, fuente);
                // The HTTP status comes straight from the service result, so this action adds no
                // codes of its own.
                return StatusCode(r.Estado, r.Cuerpo);
            }
            catch (Exception ex) { return Fallo(ex, "IaGenerarEstudio"); }
        }

        [HttpGet("catalogo/estado")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> CatalogoEstado()
        {
            try { return Ok(await _studio.EstadoCatalogoAsync()); }
            catch (Exception ex) { return Fallo(ex, "CatalogoEstadoEstudio"); }
        }

        [HttpGet("catalogo")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> CatalogoLista([FromQuery] string? q, [FromQuery] string? categoria, [FromQuery] bool soloFaltantes = false)
        {
            try
            {
                // soloFaltantes defaults to false when it is absent from the query string.
                var lista = await _studio.ListarCatalogoAsync(q, categoria, soloFaltantes);
                return Ok(lista);
            }
            catch (Exception ex) { return Fallo(ex, "CatalogoListaEstudio"); }
        }

        [HttpPost("catalogo/descripcion")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> CatalogoGuardar([FromBody] EnlaceComercialPro.Modulos.Plataforma.Modelos.CatalogoEdicionEstudio dto)
        {
            // This check runs before the try block, so a missing body or a blank source gets 400
            // without reaching the service.
            if (dto == null || string.IsNullOrWhiteSpace(dto.Fuente))
                return BadRequest(new { mensaje = "La fuente es obligatoria." });
            try
            {
                var ok = await _studio.GuardarDescripcionAsync(dto.Fuente, dto.Descripcion, dto.Habilitado, dto.Destacado, CurrentUserId());
                // False from the service is reported as 404, meaning the source is not valid.
                return ok ? Ok(new { ok = true }) : NotFound(new { ok = false, mensaje = "Fuente no válida." });
            }
            catch (Exception ex) { return Fallo(ex, "CatalogoGuardarEstudio"); }
        }

        [HttpPost("catalogo/generar")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> CatalogoGenerar([FromBody] System.Text.Json.JsonElement body, [FromServices] EstudioIaServicio ia)
        {
            try
            {
                // A JSON number that fits in 32 bits, such as 7, is passed on. A missing property,
                // 7.5 or an out-of-range number gives null, and the service receives no specific
                // source.
                int? fid = body.TryGetProperty("fuenteId", out var fe) && fe.TryGetInt32(out var fn) ? fn : null;
                var r = await ia.GenerarDescripcionesAsync(fid, CurrentUserId());
                return StatusCode(r.Estado, r.Cuerpo);
            }
            catch (Exception ex) { return Fallo(ex, "CatalogoGenerarEstudio"); }
        }

        [HttpGet("status")]
        [AllowAnonymous]
        public IActionResult Status() => Ok(new { ok = true, modulo = "OK/Estudio", version = "Estudio de Reportes disponible" });
    }
}
