/*
 * Serves the purchase-order plant endpoints, each opening its own ERP connection through
 * TransferirMercanciaController.OpenErp. AsignarPlanta hands the work to AsignarPlantaCore and
 * then writes the outcome to the audit log. DesasociarPlanta checks that the order and plant
 * exist, then stores the plant, or no plant, with the calling user. DesasociarPlantaBatch resolves
 * the order's flow id and, for each valid entry, saves its quantity and records meta plus history
 * with old and new values. EnsureSchemaAsync remembers each successful authorization-schema check
 * per connection string in _autSchemaOk, so later calls skip the database.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        // POST /compras-flujo/asignar-planta — endpoint público delgado.
        // La asignación la hace AsignarPlantaCore; aquí sólo se registra la bitácora del resultado.
        [HttpPost("asignar-planta")]
        public async Task<IActionResult> AsignarPlanta([FromBody] JsonElement body)
        {
            // The order number is read from the same body and passed twice to
            // BitacoraDeResultadoAsync as its two identifier arguments.
            var ordCompra = JsonLong(body, "ordCompra");
            var resultado = await AsignarPlantaCore(body);
            var infoGuardar = InfoResultado(resultado);
            // Estatus is taken only when the third item from InfoResultado is a JSON object with a
            // string "Estatus"; otherwise it is null and the log uses the fixed text, while e.g.
            // "Guardado" gives "Asignar planta a OC: Guardado".
            var estatusGuardarRaw = infoGuardar.Item3.ValueKind == JsonValueKind.Object
                && infoGuardar.Item3.TryGetProperty("Estatus", out var egRetx) && egRetx.ValueKind == JsonValueKind.String
                ? egRetx.GetString() : null;
            await BitacoraDeResultadoAsync(
                "proveedores.orden_compra.actualizar_oc.planta",
                resultado,
                ordCompra,
                ordCompra,
                null,
                string.IsNullOrWhiteSpace(estatusGuardarRaw)
                    ? "Planta asignada a OC."
                    : $"Asignar planta a OC: {estatusGuardarRaw}");
            // The core result is returned untouched, so logging never changes what the caller
            // receives.
            return resultado;
        }

        // POST /compras-flujo/desasociar-planta
        // Body: { ordCompra, planta }
        // Guarda la planta de la OC (planta <= 0 la deja sin planta) junto con el usuario que la cambia.
        [HttpPost("desasociar-planta")]
        public async Task<IActionResult> DesasociarPlanta([FromBody] JsonElement body)
        {
            try
            {
                // A missing or non-integer ordCompra becomes 0 and is rejected below; a planta
                // that is absent, not a number or outside int range becomes 0, which means
                // clearing the plant.
                var ordCompra = body.TryGetProperty("ordCompra", out var ordCompraEl) && ordCompraEl.TryGetInt64(out var ordCompraVal)
                    ? ordCompraVal : 0L;
                var plantaId = body.TryGetProperty("planta", out var plantaEl) && plantaEl.ValueKind == JsonValueKind.Number
                    && plantaEl.TryGetInt32(out var plantaVal) ? plantaVal : 0;
                if (ordCompra <= 0)
                    return BadRequest(new { ok = false, error = "ordCompra es requerido." });

                using var db = TransferirMercanciaController.OpenErp(_connectionString);
                await db.OpenAsync();

                var estadoOc = await ObtenerEstadoOcAsync(db, ordCompra);
                if (!estadoOc.HasValue)
                    return NotFound(new { ok = false, error = "OC no encontrada." });

                var nombrePlanta = "";
                int? codigoPlanta = null;
                // The plant is looked up only for a positive id; with 0 the name stays "" and the
                // code null, and those values are what get saved.
                if (plantaId > 0)
                {
                    // The lookup result is dynamic, so Nombre and Codigo are bound at run time; a
                    // null Nombre is stored as "".
                    dynamic planta = await ObtenerPlantaAsync(db, plantaId);
                    if (planta == null)
                        return NotFound(new { ok = false, error = "Planta no encontrada." });
                    nombrePlanta = (string)planta.Nombre ?? "";
                    codigoPlanta = (int?)planta.Codigo;
                }

                // An unauthenticated caller is recorded with an empty user name.
                await GuardarPlantaOcAsync(db, ordCompra, plantaId, nombrePlanta, codigoPlanta, User?.Identity?.Name ?? "");

                return Ok(new
                {
                    ok = true,
                    idPlanta = plantaId,
                    planta = nombrePlanta
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[Compras.DesasociarPlanta] error inesperado.");
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        // POST /compras-flujo/desasociar-planta-batch
        // Body: { ordCompra, plantas: [{ plantaId, cantidad, nota }, ...] }
        // Guarda la cantidad de cada planta en la OC y registra meta + histórico por planta.
        // Las entradas sin plantaId o con cantidad no positiva se omiten.
        [HttpPost("desasociar-planta-batch")]
        public async Task<IActionResult> DesasociarPlantaBatch([FromBody] JsonElement body)
        {
            try
            {
                var ordCompra = body.TryGetProperty("ordCompra", out var ordCompraEl) && ordCompraEl.TryGetInt64(out var ordCompraVal)
                    ? ordCompraVal : 0L;
                // An empty plantas array passes this check and returns aplicados 0, omitidos 0.
                if (ordCompra <= 0 || !body.TryGetProperty("plantas", out var plantasEl) ||
                    plantasEl.ValueKind != JsonValueKind.Array)
                    return BadRequest(new { ok = false, error = "ordCompra y `plantas` (array) son requeridos." });

                using var db = TransferirMercanciaController.OpenErp(_connectionString);
                await db.OpenAsync();

                // A flow id of zero or less is treated as the order not existing.
                var idFlujo = await ObtenerIdFlujoOcAsync(db, ordCompra);
                if (idFlujo <= 0)
                    return NotFound(new { ok = false, error = "OC no encontrada." });

                var aplicados = 0;
                var omitidos = 0;
                foreach (var item in plantasEl.EnumerateArray())
                {
                    // Unlike the single endpoint, plantaId is read as a 64-bit value here.
                    var plantaId = item.TryGetProperty("plantaId", out var plantaEl) && plantaEl.TryGetInt64(out var plantaVal)
                        ? plantaVal : 0L;
                    var cantidad = item.TryGetProperty("cantidad", out var cantidadEl) && cantidadEl.TryGetDouble(out var cantidadVal)
                        ? cantidadVal : 0d;
                    var nota = item.TryGetProperty("nota", out var notaEl)
                        ? (notaEl.GetString() ?? "").Trim()
                        : "";
                    // Entries lacking a positive plantaId or positive cantidad are only counted,
                    // e.g. { plantaId: 5, cantidad: 0 } adds 1 to omitidos and writes nothing.
                    if (plantaId <= 0 || !(cantidad > 0))
                    {
                        omitidos++;
                        continue;
                    }

                    // The previous quantity must be read before saving, otherwise the history
                    // would receive the new value as both old and new.
                    var cantidadAnterior = await ObtenerCantidadPlantaAsync(db, plantaId, idFlujo, null);
                    await GuardarCantidadPlantaAsync(db, idFlujo, plantaId, cantidad, nota);
                    // "lote" tags the history row as a batch change; the empty strings and null
                    // fill values this endpoint does not collect.
                    await UpsertMetaYHistAsync(db, idFlujo, plantaId, cantidad, cantidadAnterior, "", "", null, "", "lote");
                    aplicados++;
                }

                return Ok(new
                {
                    ok = true,
                    aplicados,
                    omitidos
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[Compras.DesasociarPlantaBatch] error inesperado.");
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        // Garantiza, una vez por cadena de conexión, que exista el schema de autorizaciones.
        private async Task<bool> EnsureSchemaAsync(SqlConnection db, SqlTransaction? tx)
        {
            // A null connection string shares the "" cache key.
            var nombre = _connectionString ?? "";
            // Only successes are cached, so a failed check is retried on the next call.
            if (_autSchemaOk.ContainsKey(nombre)) return true;
            if (await AsegurarSchemaAutorizacionesAsync(db, tx))
            {
                _autSchemaOk[nombre] = true;
                return true;
            }
            _logger.LogError("[Compras] no se pudo asegurar el schema de autorizaciones");
            return false;
        }
    }
}
