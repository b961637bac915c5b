/*
 * Serves the settlement, fleet, waybill, attachment and rate endpoints of the transport API by
 * checking the request, calling the injected services (_liq, _flotilla, _tms, _adjunto) and
 * wrapping their results in an anonymous object whose ok flag signals success. The settlement
 * endpoints all check the TMS_LIQUIDAR permission before any service call. Uploads are refused
 * when the trip reports a reason it cannot be edited.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Tms.Controllers
{
    public partial class TmsApiController : ControllerBase
    {
        // --- LIQUIDACIÓN AL OPERADOR ---

        [HttpGet("liquidacion/pendientes")]
        [HttpGet("liquidaciones/pendientes")]
        public async Task<IActionResult> LiqPendientes([FromQuery] int operadorId, [FromQuery] DateTime? ini, [FromQuery] DateTime? fin)
        {
            if (!TienePermiso("TMS_LIQUIDAR")) return SinPermisoLiquidar();
            // A missing operadorId query value binds as 0, so it is rejected here along with
            // negative values.
            if (operadorId <= 0) return BadRequest(new { ok = false, error = "Operador requerido." });
            // The three lookups run one after another; ini and fin stay null when absent and are
            // passed through unchanged.
            var viajes = await _liq.PendientesAsync(operadorId, ini, fin);
            var saldo = await _liq.SaldoPendienteAsync(operadorId);
            var gastos = await _liq.GastosSueltosAsync(operadorId);
            return Ok(new
            {
                ok = true,
                viajes,
                montoViajes = viajes.Sum(v => v.Pago),
                gastosComprobados = viajes.Sum(v => v.GastosComprobados) + gastos.Sum(g => g.Importe),
                gastosSueltos = gastos,
                saldoAnterior = saldo,
            });
        }

        [HttpGet("liquidacion/{id:int}")]
        public async Task<IActionResult> LiqDetalle(int id)
        {
            if (!TienePermiso("TMS_LIQUIDAR")) return SinPermisoLiquidar();
            // The service returns header and detail as a tuple; a null header yields 404 before
            // any expense lookup.
            var (liq, det) = await _liq.ObtenerAsync(id);
            if (liq == null) return NotFound(new { ok = false, error = "Liquidación no encontrada." });
            var gastos = await _liq.GastosDeLiquidacionAsync(id);
            return Ok(new { ok = true, liquidacion = liq, detalle = det, gastos });
        }

        [HttpGet("liquidaciones")]
        public async Task<IActionResult> LiqListar([FromQuery] int? operadorId, [FromQuery] string estado)
        {
            if (!TienePermiso("TMS_LIQUIDAR")) return SinPermisoLiquidar();
            var lista = await _liq.ListarAsync(operadorId, estado);
            return Ok(new { ok = true, liquidaciones = lista });
        }

        // GET api/tms/flotilla/operadores → operadores de la flotilla.
        [HttpGet("flotilla/operadores")]
        [HttpGet("operadores")]
        public async Task<IActionResult> FlotillaOperadores()
        {
            var lista = await _flotilla.ListarOperadoresAsync(true);
            return Ok(new { ok = true, operadores = lista });
        }

        // POST api/tms/sincronizar-carta-porte → reconstruye la seccion Documento de la Carta Porte del viaje.
        [HttpPost("sincronizar-carta-porte")]
        [HttpPost("viaje-sincronizar")]
        public async Task<IActionResult> SincronizarCartaPorte([FromBody] UbicacionDestinoDto dto)
        {
            // A missing or unreadable body binds dto as null, which is rejected like a
            // non-positive ViajeId.
            if (dto == null || dto.ViajeId <= 0) return BadRequest(new { ok = false, error = "Viaje requerido." });
            var viaje = await _tms.ObtenerViajeAsync(dto.ViajeId);
            if (viaje == null) return NotFound(new { ok = false, error = "Viaje no encontrado." });
            await _tms.SincronizarCartaPorteDocumentoAsync(viaje);
            // The amount and UUID are read from the same viaje object passed to the sync call, so
            // values it sets on that object are what is returned.
            return Ok(new
            {
                ok = true,
                montoCobrado = viaje.MontoCobrado,
                uuid = viaje.UuidCartaPorte,
            });
        }

        // POST api/tms/viaje/{id}/adjunto → sube el archivo (multipart) y lo procesa.
        // Devuelve el resultado (Concepto/Importe) y si ya se concilió.
        [HttpPost("viaje/{id}/adjunto")]
        [RequestSizeLimit(5L * 1024 * 1024)]
        public async Task<IActionResult> AdjuntoSubir(int id, IFormFile archivo)
        {
            if (archivo == null || archivo.Length == 0) return BadRequest(new { ok = false, error = "Archivo requerido." });
            // RequestSizeLimit caps the whole request body at 5 MB, multipart framing included;
            // this check caps the file itself at 4 MB.
            if (archivo.Length > 4 * 1024 * 1024) return BadRequest(new { ok = false, error = "El archivo excede el tamaño permitido." });
            // The edit-lock check runs before the file is read, so a locked trip never gets
            // buffered.
            var bloqueo = await _tms.MotivoNoEditableAsync(id);
            if (bloqueo != null) return Bloqueado(bloqueo);
            // The whole upload is copied into memory and handed over as a byte array, with the
            // fixed kind "GASTO" and the current user.
            using var ms = new MemoryStream();
            await archivo.CopyToAsync(ms);
            var r = await _adjunto.ProcesarViajeAsync(id, ms.ToArray(), archivo.ContentType, archivo.FileName, "GASTO", null, Usuario);
            return Ok(new
            {
                ok = r.Ok, gastoId = r.GastoId, concepto = r.Concepto, importe = r.Importe,
                conciliado = r.Conciliado, uuid = r.Uuid, emisor = r.Emisor, mensaje = r.Mensaje,
            });
        }

        // GET api/tms/tarifa/buscar → busca la tarifa de la ruta.
        [HttpGet("tarifa/buscar")]
        [HttpGet("tarifa-ruta")]
        public async Task<IActionResult> BuscarTarifa(string origen, string destino, string estadoOrigen, string estadoDestino, int vehiculo = -1)
        {
            // vehiculo is -1 when the query omits it; the other query values are passed through as
            // bound, possibly null.
            var r = await _tms.BuscarTarifaAsync(origen, destino, estadoOrigen, estadoDestino, vehiculo);
            return Ok(new
            {
                ok = true,
                r.Encontrada,
                r.Tarifa,
                r.TarifaAnterior,
                r.PctIncremento,
                r.Canal,
                r.Unidad,
                r.Revisar,
                r.Nota,
                r.RutaTarifa,
                r.Variantes,
                r.Exacta,
            });
        }
    }
}
