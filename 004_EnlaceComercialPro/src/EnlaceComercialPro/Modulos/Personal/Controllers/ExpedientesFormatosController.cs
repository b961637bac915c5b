/*
 * Serves the HR file endpoints under api/rrhh/expedientes. Each action turns an employee id or a
 * site number into a PDF or ZIP by calling ExpedienteFormatosService or PaquetePlantaService, then
 * adds response headers to the result. The services return a (bytes, mime) pair: a null mime means
 * nothing was found, empty bytes mean mime holds JSON text to pass through unchanged, and anything
 * else is the document itself. The site endpoints first open a SqlConnection from
 * IPersonalConnectionAccessor to look up employee ids or the site's connection string. Saving a
 * contract reuses the PDF path and then passes the bytes, as an uploaded file, to
 * ExpedientesPersonalController.SubirDocumento.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers
{
    /// <summary>Formatos de plantilla del expediente y paquetes por sitio.</summary>
    [Route("api/rrhh/expedientes")]
    [ApiController]
    [Authorize(Policy = "Interno")]
    [RequiresPermission(new[] { "Nomina", "Empleados.Expedientes" })]
    [RequierePersonal]
    public class ExpedientesFormatosController : ControllerBase
    {
        private readonly ExpedienteFormatosService _svc;
        private readonly ILogger<ExpedientesFormatosController> _log;
        // The only body returned for any caught exception; the exception itself goes to the log,
        // so internal details never reach the response.
        private const string MsgError = "Ocurrió un error al procesar la solicitud.";
        public ExpedientesFormatosController(ExpedienteFormatosService svc, ILogger<ExpedientesFormatosController> log) { _svc = svc; _log = log; }

        /// <summary>Genera un formato en PDF con los datos del expediente.</summary>
        [HttpGet("{id:int}/formato/{tipo}")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> Formato(int id, string tipo, [FromQuery] ContratoLaboralOpciones? contrato, [FromQuery] bool descargar = false)
        {
            // A null route value becomes an empty string, so ToLowerInvariant cannot throw.
            // Lowercasing makes "Contrato" and "contrato" select the same type.
            tipo = (tipo ?? "").ToLowerInvariant();
            // The type is checked against the service's list before any data access, so an unknown
            // type gets a 404 without touching the employee file.
            if (Array.IndexOf(ExpedienteFormatosService.Tipos, tipo) < 0) return NotFound(new { mensaje = "Tipo de formato no válido" });
            try
            {
                // The contract options come only from the query string and may be null.
                var (bytes, mime) = await _svc.PdfAsync(tipo, id, contrato);
                // A null mime is the service's signal that no record exists for this id.
                if (mime == null) return NotFound(new { mensaje = "Expediente no encontrado" });
                Response.Headers["Cache-Control"] = "no-store";
                Response.Headers["X-Content-Type-Options"] = "nosniff";
                // Sin bytes: el segundo valor trae una respuesta JSON del servicio.
                if (bytes == null || bytes.Length == 0) return Content(mime, "application/json; charset=utf-8");
                // descargar chooses attachment (the browser saves the file) or inline (the browser
                // shows it). For example, descargar=true gives
                // attachment;filename="<Nombre(tipo,id)>.pdf".
                Response.Headers["Content-Disposition"] = (descargar ? "attachment" : "inline") + ";filename=\"" + ExpedienteFormatosService.Nombre(tipo, id) + ".pdf\"";
                return File(bytes, "application/pdf");
            }
            catch (Exception ex) { _log.LogError(ex, "Error al generar el formato de expediente {Tipo}", tipo); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
        }

        /// <summary>
        /// Paquete de gafetes de los empleados de un sitio en un PDF. Con <c>contar</c> solo devuelve el total.
        /// </summary>
        [HttpGet("gafetes")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> GafetesLote([FromQuery] int centro, [FromQuery] bool pendientes = false, [FromQuery] bool contar = false)
        {
            // A site number of zero or below is rejected before any database connection is opened.
            if (centro <= 0) return BadRequest(new { mensaje = "Parámetro no válido" });
            try
            {
                // The accessor is resolved from the request's services for each call, not injected
                // through the constructor.
                var portal = HttpContext.RequestServices.GetRequiredService<IPersonalConnectionAccessor>();
                using var conn = new SqlConnection(portal.GetConexionIBC());
                // Take(1000) caps the batch, so a site with 1500 matching employees produces
                // badges only for the first 1000 in the order the query returns them.
                var ids = (await ExpedienteFormatosService.EmpleadoIdsPorCentroAsync(conn, centro, pendientes)).Take(1000).ToList();
                // Because this runs after the cap, n never exceeds 1000. A caller can use it to
                // check the size before asking for the heavy PDF.
                if (contar) return Ok(new { n = ids.Count });
                // The pendientes flag changes only the message text here; the filtering happened
                // in the id query.
                if (ids.Count == 0) return NotFound(new { mensaje = pendientes ? "No hay empleados que necesitan gafete en este sitio" : "No hay empleados con expediente en este sitio" });
                var (bytes, mime, total) = await _svc.GafetesLoteAsync(ids);
                if (mime == null) return NotFound(new { mensaje = "No se encontraron empleados con expediente" });
                Response.Headers["X-Content-Type-Options"] = "nosniff";
                if (bytes == null || bytes.Length == 0) return Content(mime, "application/json; charset=utf-8");
                // The file name carries the site number, so centro=12 gives gafetes-12.pdf.
                Response.Headers["Content-Disposition"] = "inline;filename=\"gafetes-" + centro + ".pdf\"";
                return File(bytes, "application/pdf");
            }
            catch (Exception ex) { _log.LogError(ex, "Error al generar el paquete de gafetes del sitio"); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
        }

        /// <summary>
        /// Carátula en PDF de los expedientes de un sitio.
        /// </summary>
        [HttpGet("caratula-planta")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> CaratulaPlanta([FromQuery] int centro, [FromQuery] bool bajas = false, [FromQuery] bool puesto = false,
            [FromQuery] bool ingreso = false, [FromQuery] string? periodo = null, [FromQuery] bool recibos = false, [FromQuery] bool docs = false)
        {
            if (centro <= 0) return BadRequest(new { mensaje = "Parámetro no válido" });
            // periodo is optional here, but when present it must be a four-digit year from 1900 to
            // 2099. "2024" passes, while "24" or "2100" returns 400.
            if (periodo != null && !System.Text.RegularExpressions.Regex.IsMatch(periodo, @"^(19|20)\d{2}$")) return BadRequest(new { mensaje = "Parámetro no válido" });
            try
            {
                // PaquetePlantaService is resolved for each request. The query flags are copied
                // one-to-one into the options object.
                var (bytes, mime) = await HttpContext.RequestServices.GetRequiredService<PaquetePlantaService>()
                    .CaratulaAsync(centro, new PaquetePlantaOpciones { Bajas = bajas, Puesto = puesto, Ingreso = ingreso, Periodo = periodo, Recibos = recibos, Documentos = docs });
                if (mime == null) return NotFound(new { mensaje = "No hay expedientes en ese sitio" });
                Response.Headers["Cache-Control"] = "no-store";
                Response.Headers["X-Content-Type-Options"] = "nosniff";
                if (bytes == null || bytes.Length == 0) return Content(mime, "application/json; charset=utf-8");
                Response.Headers["Content-Disposition"] = "inline;filename=\"caratula-planta-" + centro + ".pdf\"";
                return File(bytes, "application/pdf");
            }
            catch (Exception ex) { _log.LogError(ex, "Error al generar la carátula pdf pdf del sitio"); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
        }

        /// <summary>
        /// Paquete ZIP de todo el sitio para el periodo indicado.
        /// </summary>
        [HttpGet("paquete-planta")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> PaquetePlanta([FromQuery] int centro, [FromQuery] string? periodo,
            [FromQuery] bool recibos = true, [FromQuery] bool docs = true,
            [FromQuery] bool bajas = false, [FromQuery] bool puesto = false,
            [FromQuery] bool ingreso = false)
        {
            // Unlike the cover sheet, this action requires periodo. A null value becomes "", which
            // fails the year pattern and returns 400.
            if (centro <= 0 || !System.Text.RegularExpressions.Regex.IsMatch(periodo ?? "", @"^(19|20)\d{2}$")) return BadRequest(new { mensaje = "Parámetro no válido" });
            try
            {
                var portal = HttpContext.RequestServices.GetRequiredService<IPersonalConnectionAccessor>();
                string? ibc;
                // The braceless using covers only this statement, so the connection is disposed as
                // soon as the site's connection string is read. A null result means the site is
                // unknown.
                using (var conn = new SqlConnection(portal.GetConexionIBC())) ibc = await ExpedienteFormatosService.ObtenerConexionPorCentroAsync(conn, centro);
                if (ibc == null) return NotFound(new { mensaje = "No hay expedientes en ese sitio" });
                var (bytes, mime) = await HttpContext.RequestServices.GetRequiredService<PaquetePlantaService>()
                    .PaqueteAsync(centro, ibc, new PaquetePlantaOpciones
                    {
                        Bajas = bajas,
                        Puesto = puesto,
                        Ingreso = ingreso,
                        Periodo = periodo,
                        Recibos = recibos,
                        Documentos = docs
                    });
                // In this pair the second value is the download file name, not a content type, and
                // null bytes mean there was nothing to package.
                if (bytes == null) return NotFound(new { mensaje = "No hay expedientes en ese sitio" });
                Response.Headers["X-Content-Type-Options"] = "nosniff";
                // Passing a file name to File makes the response an attachment download under that
                // name.
                return File(bytes, "application/zip", mime);
            }
            catch (Exception ex) { _log.LogError(ex, "Error al generar el paquete de planta del sitio"); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
        }

        /// <summary>
        /// Genera el contrato con los datos recibidos en el body y lo sube al expediente.
        /// </summary>
        [HttpPost("{id:int}/formato/contrato/guardar")]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("HeavyOpPolicy")]
        public Task<IActionResult> GuardarContrato(int id, [FromBody] ContratoLaboralOpciones contrato) => GuardarContratoInterno(id, contrato);

        // Holds the save logic for the POST action. It builds the contract, then stores it through
        // the employee-file upload action.
        internal async Task<IActionResult> GuardarContratoInterno(int id, ContratoLaboralOpciones contrato)
        {
            try
            {
                // The body's options go through the same PdfAsync path as the GET endpoint, with
                // the type fixed to the contract.
                var (bytes, mime) = await _svc.PdfAsync(ExpedienteFormatosService.TipoContrato, id, contrato);
                if (mime == null) return NotFound(new { mensaje = "Expediente no encontrado" });
                // Here empty bytes count as a failure, unlike the GET action, which would forward
                // them as JSON.
                if (bytes == null || bytes.Length == 0) return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "No se pudo generar el contrato. Intenta de nuevo." });
                // The PDF is wrapped as a form upload under field name "archivo". Headers is set
                // first because the ContentType setter writes into it.
                var file = new FormFile(new MemoryStream(bytes), 0, bytes.Length, "archivo", ExpedienteFormatosService.Nombre(ExpedienteFormatosService.TipoContrato, id)) { Headers = new HeaderDictionary(), ContentType = "application/pdf" };
                // ActivatorUtilities fills the controller's constructor dependencies from the
                // request's services. Sharing ControllerContext gives it the current HttpContext,
                // user and route data, so its results behave as in a direct request.
                var upload = ActivatorUtilities.CreateInstance<ExpedientesPersonalController>(HttpContext.RequestServices);
                upload.ControllerContext = ControllerContext;
                // The description falls back to ContratoLaboralOpciones.Indefinido when contrato
                // or its Tipo is null. The upload action's result is returned as-is.
                return await upload.SubirDocumento(id, file, ExpedienteService.TipoContrato, "Contrato laboral: " + (contrato?.Tipo ?? ContratoLaboralOpciones.Indefinido));
            }
            catch (Exception ex) { _log.LogError(ex, "Error al guardar el contrato del expediente"); return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError }); }
        }
    }
}
