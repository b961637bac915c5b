/*
 * Exposes JSON endpoints for route rates, active vehicles, trips, a trip's destination and inline
 * expense attachments. Each action calls the injected services and wraps the result as { ok, ...
 * }, and errors come back with ok=false and a message. The trip detail combines the trip, its
 * expenses, a cost summary that uses the configured cost VAT rate, the edit-lock reason and the
 * linked transport document, and clears attachment URLs before it responds.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Tms.Controllers
{
    public partial class TmsApiController : ControllerBase
    {
        [HttpGet("tarifas")]
        public async Task<IActionResult> Tarifas()
        {
            var lista = await _tms.ListarTarifasAsync();
            // ConvertAll means the service returns a List; each rate is reshaped so that
            // Tarifa2026 goes out under the plain name "tarifa" and the other fields keep their
            // own names.
            return Ok(new { ok = true, tarifas = lista.ConvertAll(t => new
            {
                t.Id, t.Canal, t.Origen, t.Destino, t.Unidad, t.Tarifa2025, tarifa = t.Tarifa2026,
                t.PctIncremento, t.Revisar, t.Nota
            }) });
        }

        [HttpPost("viaje/ubicacion-destino")]
        [HttpPost("viaje-ubicacion-destino")]
        public async Task<IActionResult> UbicacionDestino([FromBody] UbicacionDestinoDto dto)
        {
            // Only ViajeId is checked here, so a UbicacionId of 0 or less still reaches the
            // service.
            if (dto == null || dto.ViajeId <= 0) return BadRequest(new { ok = false, error = "ViajeId requerido." });
            var (ok, mensaje) = await _flotilla.AsignarUbicacionDestinoAsync(dto.ViajeId, dto.UbicacionId);
            // A service refusal becomes 409 Conflict and passes the service's message on to the
            // client.
            return ok ? Ok(new { ok = true }) : Conflict(new { ok = false, error = mensaje });
        }

        [HttpGet("unidades")]
        public async Task<IActionResult> Unidades()
        {
            var lista = await _flotilla.ListarUnidadesAsync(soloActivas: true);
            return Ok(new { ok = true, unidades = lista });
        }

        // Sirve el archivo adjunto de un gasto inline.
        // Descarga interna autenticada de adjuntos.
        [HttpGet("gasto/{id:int}/descargar")]
        [HttpGet("gasto/{id:int}/adjunto")]
        public async Task<IActionResult> DescargarGasto(int id)
        {
            // A null result, meaning the expense has no stored file, gives 404.
            var r = await _adjunto.ResolverArchivoAsync(id);
            if (r == null) return NotFound(new { ok = false, error = "Sin archivo adjunto." });
            // The whole file is read into memory before it is sent.
            var bytes = await System.IO.File.ReadAllBytesAsync(r.Value.ruta);
            // GetFileName drops any directory part of the stored name, so "docs/2/factura.pdf"
            // becomes "factura.pdf"; the next line covers a name that ends up blank.
            var nombre = Path.GetFileName(r.Value.nombre) ?? "archivo";
            if (string.IsNullOrWhiteSpace(nombre)) nombre = "archivo";
            // nosniff tells the browser to keep to the declared content type.
            Response.Headers["X-Content-Type-Options"] = "nosniff";
            // Inline asks the browser to show the file rather than save it, and ContentDisposition
            // formats the file name for the header.
            Response.Headers["Content-Disposition"] = new System.Net.Mime.ContentDisposition { Inline = true, FileName = nombre }.ToString();
            return File(bytes, r.Value.contenido);
        }

        // Viajes
        [HttpGet("viajes")]
        public async Task<IActionResult> Viajes([FromQuery] string? estado)
        {
            var lista = await _tms.ListarViajesAsync(estado);
            return Ok(new { ok = true, viajes = lista });
        }

        [HttpGet("viaje/{id:int}")]
        public async Task<IActionResult> Viaje(int id)
        {
            var v = await _tms.ObtenerViajeAsync(id);
            if (v == null) return NotFound(new { ok = false, error = "Viaje no encontrado." });
            // Carta Porte vinculada del viaje
            CartaPorteDocInfo? cpInfo = v.DocumentIdCartaPorte is > 0
                ? await _tms.InfoDocumentoCartaPorteAsync(v.DocumentIdCartaPorte.Value) : null;
            // The cost summary is computed from the expenses before their attachment URLs are
            // cleared below.
            var gastos = await _tms.GastosDeViajeAsync(id);
            var cfg = await _tms.GetConfigAsync();
            var resumen = _tms.CalcularResumen(v, gastos, cfg.TasaIvaCostos);
            // Privacidad: jamás exponer la URL del adjunto.
            // El detalle solo informa si existe adjunto; la descarga va por el endpoint interno.
            foreach (var g in gastos)
            {
                // The flag must be set before the URL is cleared; in the other order every flag
                // would be false.
                g.TieneAdjunto = !string.IsNullOrWhiteSpace(g.AdjuntoUrl);
                g.AdjuntoUrl = null;
            }
            // Motivo de bloqueo de la edición (null = editable)
            string? motivo = MotivoBloqueo(v);
            // Resumen del documento vinculado
            object? cp = cpInfo != null ? new { documentId = cpInfo.DocumentId, folio = cpInfo.FolioTexto, estado = cpInfo.Estado } : v.DocumentIdCartaPorte is > 0 ? new { documentId = v.DocumentIdCartaPorte.Value, folio = "", estado = "Borrador" } : null;
            // cartaPorteDoc is the looked-up document info when one was found, a "Borrador"
            // placeholder with an empty folio when only the id is set, and null otherwise.
            return Ok(new { ok = true, viaje = v, gastos, resumen, editable = motivo == null, motivoBloqueo = motivo, cartaPorteDoc = cp });
        }
    }
}
