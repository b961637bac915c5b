/*
 * Exposes the transport module's JSON endpoints under api/tms. Each action checks or clamps its
 * input, hands the work to the _tms, _flotilla or _adjunto services, and turns the result into an
 * HTTP status with an { ok, msg } body. Services report failure either as an (ok, msg) tuple or as
 * a reason string, where null means success. The class attributes gate every action by policy,
 * module, TMS permission and antiforgery token before any action code runs.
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
        [HttpGet("docvence")]
        [HttpGet("docs-por-vencer")]
        public async Task<IActionResult> DocVence([FromQuery] int dias = 30)
        {
            // Clamps the window to 0..365 days, so dias=500 queries 365 and dias=-3 queries 0. The
            // response echoes the clamped value so the client sees the window actually used.
            if (dias < 0) dias = 0;
            if (dias > 365) dias = 365;
            var lista = await _flotilla.ListarDocsPorVencerAsync(dias);
            return Ok(new { ok = true, dias, docs = lista });
        }

        // ===== Config =====

        [HttpGet("config")]
        public async Task<IActionResult> GetConfig()
        {
            var c = await _tms.GetConfigAsync();
            return Ok(new { ok = true, config = c });
        }

        /// <summary>
        /// A null body returns 400. ValidarConfig returns an error message, or null when the config
        /// may be saved.
        /// </summary>
        [HttpPost("config")]
        public async Task<IActionResult> SaveConfig([FromBody] TmsConfig c)
        {
            if (c == null) return BadRequest(new { ok = false, msg = "Los datos no son válidos." });
            var error = ValidarConfig(c);
            if (error != null) return BadRequest(new { ok = false, msg = error });

            // Recorta espacios SIN mayúsculas ni quitar acentos (los datos del emisor se guardan como se capturan).
            c.OrigenNombre    = (c.OrigenNombre ?? "").Trim();
            // The null-coalescing means that after this block none of these sender fields is
            // stored as null, only as a trimmed string.
            c.OrigenRfc       = (c.OrigenRfc ?? "").Trim();
            c.OrigenCp        = (c.OrigenCp ?? "").Trim();
            c.OrigenEstadoCode= (c.OrigenEstadoCode ?? "").Trim();
            c.OrigenMunicipioCode = (c.OrigenMunicipioCode ?? "").Trim();
            c.OrigenColoniaCode   = (c.OrigenColoniaCode ?? "").Trim();
            c.OrigenCalle     = (c.OrigenCalle ?? "").Trim();
            c.OrigenNumExt    = (c.OrigenNumExt ?? "").Trim();
            c.OrigenNumInt    = (c.OrigenNumInt ?? "").Trim();

            await _tms.GuardarConfigAsync(c, Usuario);
            return Ok(new { ok = true });
        }

        // ===== Gastos (editar) =====

        [HttpPut("gastos/{id:int}")]
        [HttpPost("gasto/editar")]
        public async Task<IActionResult> EditarGasto([FromBody] EditarGastoDto dto)
        {
            if (dto == null || dto.Id <= 0) return BadRequest(new { ok = false, msg = "El gasto es obligatorio." });
            // Both bounds are exclusive: 0 and 1,000,000 are rejected, while 999,999.99 is
            // accepted.
            if (dto.Importe <= 0 || dto.Importe >= 1000000m)
                return BadRequest(new { ok = false, msg = "El importe debe ser mayor a 0 y menor a 1,000,000." });
            // The amount is checked before rounding, then rounded to two decimals with
            // Math.Round's default to-even rule, so 12.345 is saved as 12.34.
            var (ok, msg) = await _tms.EditarGastoAsync(dto.Id, dto.Concepto ?? "", dto.Descripcion ?? "", Math.Round(dto.Importe, 2), dto.Fecha, Usuario);
            // A refusal from the service returns 409 with the service's message.
            if (!ok) return Conflict(new { ok = false, msg });
            return Ok(new { ok = true });
        }

        [HttpDelete("gastos/{id:int}")]
        [HttpDelete("gasto/{id:int}")]
        public async Task<IActionResult> EliminarGasto(int id)
        {
            var g = await _tms.GastoBasicoAsync(id);
            if (g == null) return NotFound(new { ok = false, msg = "El gasto no existe." });
            // A gasto that belongs to a liquidación is blocked before its trip is checked, so the
            // liquidación message takes precedence.
            if (g.LiquidacionId > 0) return Bloqueado("No se puede modificar un gasto que ya está pagado/liquidado (pertenece a una liquidación).");
            if (g.ViajeId > 0)
            {
                // MotivoNoEditableAsync returns null when the trip still allows changes, or
                // otherwise the reason shown to the user.
                var motivo = await _tms.MotivoNoEditableAsync(g.ViajeId);
                if (motivo != null) return Bloqueado(motivo);
            }
            // Deletion happens only after both checks pass.
            await _adjunto.EliminarGastoAsync(id);
            return Ok(new { ok = true });
        }

        [HttpPost("estado")]
        public async Task<IActionResult> CambiarEstado(int id, [FromBody] EstadoDto dto)
        {
            if (dto == null || string.IsNullOrWhiteSpace(dto.Estado)) return BadRequest(new { ok = false, msg = "Estado inválido." });
            // Unknown states normalize to null and return 400. Known ones become the canonical
            // form used in the comparisons below.
            var nuevo = CatalogosHelper.NormalizarEstado(dto.Estado);
            if (nuevo == null) return BadRequest(new { ok = false, msg = "Estado inválido." });

            var v = await _tms.ObtenerViajeAsync(id);
            if (v == null) return NotFound(new { ok = false, msg = "El viaje no existe." });

            // "Liquidado por error" es un estado administrativo que pertenece al flujo de
            // PAGOS/LIQUIDACIONES: no se gestiona desde la pantalla Viajes aunque el usuario
            // tenga permiso TMS, tanto para ponérselo a otro viaje como para quitárselo a uno
            // que ya lo tenga.
            var estadoActual = CatalogosHelper.NormalizarEstado(v.Estado) ?? "";
            bool permisoPagos = TienePermiso("PAGOS");
            // Without PAGOS, a move from "EN RUTA" to "LIQUIDADO POR ERROR", or back out of it,
            // returns 403. Setting a trip to the state it already has skips this check.
            if (estadoActual != nuevo && (nuevo == "LIQUIDADO POR ERROR" || estadoActual == "LIQUIDADO POR ERROR") && !permisoPagos)
                return StatusCode(403, new { ok = false, msg = "Solo quien tenga el permiso de Pagos puede cambiar o revertir \"Liquidado por error\"." });

            // The permission flag is passed on, so the service can apply its own rules for it.
            var (ok, msg) = await _tms.CambiarEstadoAsync(id, nuevo, permisoPagos);
            if (!ok) return BadRequest(new { ok = false, msg });
            return Ok(new { ok = true });
        }

        [HttpDelete("operadores/{id:int}")]
        [HttpDelete("operador/{id:int}")]
        public async Task<IActionResult> EliminarOperador(int id)
        {
            // A null reason means the driver was deleted. Otherwise the service's reason comes
            // back as 409.
            var motivo = await _flotilla.EliminarOperadorAsync(id);
            if (motivo != null) return Conflict(new { ok = false, msg = motivo });
            return Ok(new { ok = true });
        }

        [HttpDelete("unidades/{id:int}")]
        [HttpDelete("unidad/{id:int}")]
        public async Task<IActionResult> EliminarUnidad(int id)
        {
            // Same contract as EliminarOperador, applied to vehicles.
            var motivo = await _flotilla.EliminarUnidadAsync(id);
            if (motivo != null) return Conflict(new { ok = false, msg = motivo });
            return Ok(new { ok = true });
        }

        // ===== Tarifas =====

        [HttpDelete("tarifas/{id:int}")]
        [HttpDelete("tarifa/{id:int}")]
        public async Task<IActionResult> EliminarTarifa(int id)
        {
            // No result is checked here, so this action always answers ok once the service call
            // completes.
            await _tms.EliminarTarifaAsync(id);
            return Ok(new { ok = true });
        }
    }
}
