/*
 * Exposes the purchase-order mailbox to mobile clients as JSON endpoints that all delegate to
 * IBuzonOCService. Each action checks or normalizes its input, awaits one service call and wraps
 * the result in an object whose ok flag reports success. Expected refusals come back as 200 with
 * ok false, while unexpected exceptions go through Error500 as a logged 500. Class-level
 * attributes gate every action, invoice generation adds a narrower permission and its own rate
 * limit, and Usuario is passed to every call that writes.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    /// <summary>API móvil del Buzón OC, con la misma operación que la interfaz web.
    /// Requiere token móvil, módulo MOD_BUZON_OC activo, módulo licenciado y permiso de pantalla.</summary>
    [ApiController]
    [Route("api/movil/v1/buzon-oc")]
    [Authorize(AuthenticationSchemes = "MovilToken", Policy = "Interno")]
    [Microsoft.AspNetCore.Mvc.IgnoreAntiforgeryToken]
    [RequiresModule("MOD_CONVERTIDOR", new[] { "MOD_FACTURAS_SDK", "MOD_COMERCIAL" }, SoloLicencia = true)]
    [ModuloActivo(new[] { "MOD_BUZON_OC" })]
    [RequiresPermission(new[] { "Convertidor", "FacturasSDK" })]
    public class MovilBuzonController : ControllerBase
    {
        private readonly IBuzonOCService _svc;
        private readonly ILogger<MovilBuzonController> _log;

        public MovilBuzonController(IBuzonOCService svc, ILogger<MovilBuzonController> log)
        { _svc = svc; _log = log; }

        // Falls back to the literal MOVIL when the principal has no name, so write operations
        // always receive a non-null user string.
        private string Usuario => User?.Identity?.Name ?? "MOVIL";

        // Shared catch handler: the exception and operation name go only to the log, and the
        // client gets a fixed Spanish message, so no exception detail reaches the response.
        private IActionResult Error500(Exception ex, string op, string msg)
        {
            _log.LogError(ex, "MovilBuzonController.{Op} falló", op);
            return StatusCode(500, new { ok = false, mensaje = msg });
        }

        /// <summary>Tablero de trabajo del buzón.</summary>
        [HttpGet("tablero")]
        public async Task<IActionResult> Tablero(int dias = 2)
        {
            try
            {
                // Days below 1 are raised to 1, so dias=0 or dias=-5 both request a one-day board;
                // larger values pass through unchanged.
                var t = await _svc.TableroAsync(Math.Max(1, dias));
                return Ok(new { ok = true, tablero = t });
            }
            catch (Exception ex) { return Error500(ex, "Tablero", "No se pudo cargar el tablero del buzón."); }
        }

        /// <summary>Lista las entradas del buzón, con filtro opcional por estado.</summary>
        [HttpGet("")]
        public async Task<IActionResult> Listar(string? estado = null)
        {
            // An unknown status is dropped rather than rejected, so estado=foo lists every entry
            // just as if no filter were given.
            if (!string.IsNullOrWhiteSpace(estado) && !BuzonOCService.IsValidEstado(estado)) estado = null;
            try
            {
                var lista = await _svc.ListarAsync(estado);
                return Ok(new { ok = true, entradas = lista });
            }
            catch (Exception ex) { return Error500(ex, "Listar", "No se pudo listar el buzón."); }
        }

        /// <summary>Detalle de una entrada del buzón.</summary>
        [HttpGet("{id:int}")]
        public async Task<IActionResult> Detalle(int id)
        {
            try
            {
                var d = await _svc.DetalleAsync(id);
                // A null detail from the service is the only not-found signal, and it becomes a
                // 404 instead of the 200-with-ok-false used elsewhere.
                return d is null
                    ? NotFound(new { ok = false, mensaje = "Entrada no encontrada." })
                    : Ok(new { ok = true, entrada = d });
            }
            catch (Exception ex) { return Error500(ex, "Detalle", "No se pudo leer la entrada."); }
        }

        /// <summary>PDF de la entrada.</summary>
        [HttpGet("{id:int}/pdf")]
        public async Task<IActionResult> Pdf(int id)
        {
            try
            {
                var (pdf, nombre) = await _svc.ObtenerPdfAsync(id);
                if (pdf is null) return NotFound(new { ok = false, mensaje = "PDF no disponible." });
                Response.Headers["Content-Disposition"] = "inline";
                // When the service returns no name, the entry id builds one: id 42 yields
                // buzon_42.pdf.
                return File(pdf, "application/pdf", $"{nombre ?? $"buzon_{id}"}.pdf");
            }
            catch (Exception ex) { return Error500(ex, "Pdf", "No se pudo obtener el PDF."); }
        }

        /// <summary>Búsqueda en el catálogo de productos.</summary>
        [HttpGet("productos")]
        public async Task<IActionResult> Productos(string? q = null)
        {
            try
            {
                // A missing query becomes an empty string and surrounding spaces are removed
                // before searching; what an empty search returns is decided by the service.
                var lista = await _svc.BuscarProductosAsync((q ?? "").Trim());
                return Ok(new { ok = true, productos = lista });
            }
            catch (Exception ex) { return Error500(ex, "Productos", "No se pudo consultar el catálogo de productos."); }
        }

        /// <summary>Sube un archivo al buzón (multipart, campo archivo).</summary>
        [HttpPost("subir")]
        [RequestSizeLimit(11_534_336)]
        [EnableRateLimiting("UploadPolicy")]
        public async Task<IActionResult> Subir(IFormFile? archivo)
        {
            // Validation failures here return 200 with ok false, so the client handles them like
            // any other refusal.
            if (archivo == null || archivo.Length == 0)
                return Ok(new { ok = false, mensaje = "Archivo vacío." });

            // Only the final path segment of the client-supplied name is kept, which strips any
            // directory part the client sent.
            var nombreOrig = Path.GetFileName(archivo.FileName);
            // This byte limit is below the request-level limit on the action, so a file between
            // the two reaches this check and gets a readable message instead of being refused by
            // the server.
            if (archivo.Length > 11_272_192)
                return Ok(new { ok = false, mensaje = "El archivo excede 11 MB." });

            byte[] bytes;
            // The whole upload is buffered in memory because both the content check and the
            // service take a byte array.
            using (var ms = new MemoryStream())
            {
                await archivo.CopyToAsync(ms);
                bytes = ms.ToArray();
            }
            // The type is judged from the bytes, not from the file name or the declared content
            // type.
            if (!BuzonOCService.EsPdfOXml(bytes))
                return Ok(new { ok = false, mensaje = "No es un archivo válido." });

            try
            {
                var res = await _svc.RecibirAsync(bytes, nombreOrig, Usuario);
                return Ok(new { ok = res.Ok, resultado = res, mensaje = res.Ok ? null : res.Error });
            }
            catch (Exception ex) { return Error500(ex, "Subir", "No se pudo procesar el archivo."); }
        }

        /// <summary>Genera la factura a partir de la entrada.</summary>
        [HttpPost("{id:int}/generar-factura")]
        [RequiresPermission(new[] { "FacturasSDK" })]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> GenerarFactura(int id, [FromBody] BuzonOCController.GenerarFacturaReq req)
        {
            // Request parsing is shared with the web controller: ArmarFactura returns an error
            // text or null, and on null fills the mapping, description, tax rates and CFDI values
            // used below.
            var msgError = BuzonOCController.ArmarFactura(req, out var mapeo, out var desc, out var impTasas, out var cfdi);
            if (msgError != null) return Ok(new { ok = false, mensaje = msgError });
            try
            {
                // An empty tax-rate collection is sent as null, so the service receives either
                // real rates or nothing.
                var res = await _svc.GenerarFacturaAsync(
                    id, mapeo, desc, Usuario, cfdi,
                    impTasas.Count > 0 ? impTasas : null);
                return Ok(new { ok = res.Ok, resultado = res, mensaje = res.Ok ? $"Factura generada con folio {res.Folio}." : res.Error });
            }
            catch (Exception ex) { return Error500(ex, "GenerarFactura", "No se pudo generar la factura."); }
        }

        /// <summary>Quita la entrada del buzón.</summary>
        [HttpPost("{id:int}/eliminar")]
        public async Task<IActionResult> Eliminar(int id)
        {
            try
            {
                // Admin status comes only from an esAdmin claim equal to 1; a missing claim or any
                // other value means non-admin, and the service decides what that permits.
                var esAdmin = User?.Claims.FirstOrDefault(c => c.Type == "esAdmin")?.Value == "1";
                var (ok, msg) = await _svc.EliminarAsync(id, Usuario, esAdmin);
                return Ok(new { ok = ok, mensaje = ok ? "Entrada eliminada." : msg });
            }
            catch (Exception ex) { return Error500(ex, "Eliminar", "No se pudo eliminar la entrada."); }
        }

        /// <summary>Rechaza una entrada con motivo.</summary>
        [HttpPost("{id:int}/rechazar")]
        public async Task<IActionResult> Rechazar(int id, [FromBody] MovilRechazoReq req)
        {
            // A missing body and a blank reason both trim to empty and are refused before the
            // service is called.
            var motivo = (req?.Motivo ?? "").Trim();
            if (motivo.Length == 0)
                return Ok(new { ok = false, mensaje = "Indique el motivo de rechazo." });
            try
            {
                var ok = await _svc.RechazarAsync(id, motivo, Usuario);
                // The service reports only a boolean, so the client message cannot tell an already
                // accepted entry from a missing one.
                return Ok(new { ok = ok, mensaje = ok ? "Entrada rechazada." : "No se pudo rechazar (¿ya estaba aceptada o no existe?)." });
            }
            catch (Exception ex) { return Error500(ex, "Rechazar", "No se pudo rechazar la entrada."); }
        }
    }
}
