/*
 * Endpoints and helpers that map a purchasing flow operation to its purchase order, store global
 * flow settings as configuration keys, save or delete an operation's supplier requirement, and
 * push pending invoice series, folio and UUID data to every operation listed in a bridge JSON.
 * Request bodies arrive as raw JsonElement and are read property by property, so missing fields
 * become empty strings, false or 0 rather than binding errors. Each database step opens its own
 * connection from _connectionString, except ResolverOcDesdeBodyAsync, which uses the caller's. The
 * endpoints answer with an ok flag and turn exceptions into a logged 500 with error-interno, while
 * the helpers log a warning and return 0 or nothing.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Net;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        // Resuelve el OrdenCompraId real desde Finanzas_FlujoCobroOperaciones a partir de la operacion del flujo.
        private async Task<long> ResolverOcDesdeOperacionAsync(long finOpId)
        {
            // Ids of zero or less return 0 at once, without opening a connection.
            if (finOpId <= 0) return 0;
            try
            {
                using var db = SqlHelper.OpenConnection(_connectionString);
                var fromBridge = await db.GetOcIdFromFlujoAsync(finOpId, TimeoutSegBridge);
                // A null result from the bridge lookup is passed on as 0 instead of being treated
                // as an error.
                return await ResolverOcAsync(fromBridge ?? 0L);
            }
            catch (Exception ex)
            {
                // Any failure is logged as a warning and reported as 0, so callers cannot tell a
                // failed lookup from an operation with no order.
                _logger.LogWarning(ex, "ResolverOcAsync: bridge resolve fallo finOpId={FinOpId}.", finOpId);
                return 0;
            }
        }

        // Devuelve el OC real para una op. Si body trae OrdenCompraId > 0 lo usa directo; si no, resuelve via Finanzas_FlujoCobroOperaciones.
        private async Task<long> ResolverOcDesdeBodyAsync(JsonElement body, SqlConnection db)
        {
            if (body.ValueKind != JsonValueKind.Object) return 0;
            // A positive numeric OrdenCompraId wins outright; zero, negative, string or
            // non-integer values fall through to the operation lookup.
            if (body.TryGetProperty("OrdenCompraId", out var ocEl) && ocEl.ValueKind == JsonValueKind.Number && ocEl.TryGetInt64(out var ocId) && ocId > 0)
            {
                return ocId;
            }
            // FinanzasOperacionId is only read here when it is a JSON string, so a numeric value
            // gives an empty text and a result of 0.
            var finOpIdStr = body.TryGetProperty("FinanzasOperacionId", out var finEl) && finEl.ValueKind == JsonValueKind.String
                ? (finEl.GetString() ?? "").Trim()
                : "";
            if (finOpIdStr.Length == 0) return 0;
            var bridge = await db.GetInt64FromTextoAsync(finOpIdStr);
            return bridge ?? 0;
        }

        // Propaga CFDI pendiente desde la confirmacion a todas las OCs dueias de las operaciones del flujo. No bloquea si falla.
        private async Task PropagarCfdiAsync(string serie, string folio, string uuid, string bridgeJson)
        {
            // Example: serie " A " and folio "12" give "A-12", while both empty give "-", which
            // the next line treats as no series/folio; "A" with no folio gives "A-" and still
            // counts as present.
            var serieFolio = string.Format("{0}-{1}", (serie ?? "").Trim(), (folio ?? "").Trim()).Trim();
            var tieneSerieFolio = serieFolio != "-";
            var u = (uuid ?? "").Trim().ToUpper();
            // Nothing is done unless there is a series/folio or a UUID.
            if (!tieneSerieFolio && u.Length == 0) return;
            var ids = new List<long>();
            try
            {
                using var doc = JsonDocument.Parse(bridgeJson);
                // Only positive whole numbers under these four keys are collected; strings, nulls
                // and other kinds are skipped.
                foreach (var key in new[] { "compra", "pagoProveedor", "pagoCliente", "operacion" })
                {
                    if (doc.RootElement.TryGetProperty(key, out var el) && el.ValueKind == JsonValueKind.Number && el.GetInt64() > 0)
                        ids.Add(el.GetInt64());
                }
                if (doc.RootElement.TryGetProperty("extra", out var ex) && ex.ValueKind == JsonValueKind.Array)
                {
                    foreach (var v in ex.EnumerateArray())
                    {
                        if (v.ValueKind == JsonValueKind.Number && v.GetInt64() > 0) ids.Add(v.GetInt64());
                    }
                }
            }
            catch { return; }
            // Duplicates are removed, so an id listed under more than one key is sent once.
            ids = ids.Distinct().Where(x => x > 0).ToList();
            if (ids.Count == 0) return;
            try
            {
                using var db = SqlHelper.OpenConnection(_connectionString);
                await db.PropagarCfdiAFlujoAsync(ids, tieneSerieFolio, serieFolio, u);
            }
            catch (Exception ex)
            {
                // Database failures are only logged, so the caller's flow carries on.
                _logger.LogWarning(ex, "PropagarCfdiAsync error.");
            }
        }

        [HttpPost("set-config")]
        public async Task<IActionResult> SetConfigGlobal([FromBody] JsonElement body)
        {
            try
            {
                var key = body.TryGetProperty("key", out var kEl) ? kEl.GetString() ?? "" : "";
                var val = body.TryGetProperty("value", out var vEl) ? vEl.GetString() ?? "" : "";
                var tgt = body.TryGetProperty("target", out var tEl) ? tEl.GetString() ?? "" : "";
                // Only JSON true or the string "true" in any letter case counts as disabled;
                // anything else, including a missing property, stores "false".
                var disabled = body.TryGetProperty("disabled", out var dEl) && (dEl.ValueKind == JsonValueKind.True || (dEl.ValueKind == JsonValueKind.String && string.Equals(dEl.GetString(), "true", StringComparison.OrdinalIgnoreCase)));
                var poTtl = body.TryGetProperty("tipoOperacion", out var tipoOpEl) && tipoOpEl.ValueKind == JsonValueKind.String ? tipoOpEl.GetString() ?? "" : "";
                // A missing, non-string or blank tipoOperacion is stored as "compra".
                if (string.IsNullOrWhiteSpace(poTtl)) poTtl = "compra";
                var reqProducto = body.TryGetProperty("RequerimientoClaveProducto", out var rpEl) && (rpEl.ValueKind == JsonValueKind.True || (rpEl.ValueKind == JsonValueKind.String && string.Equals(rpEl.GetString(), "true", StringComparison.OrdinalIgnoreCase)));
                using var db = SqlHelper.OpenConnection(_connectionString);
                // Each value is written to its own key one after another on one connection, in
                // this fixed order.
                await UpsertConfig(db, "enlace_flujo_tipo", key, "Clave del flujo");
                await UpsertConfig(db, "enlace_flujo_value", val, "Valor del flujo");
                await UpsertConfig(db, "enlace_flujo_target", tgt, "Destino del flujo");
                await UpsertConfig(db, "enlace_flujo_disabled", disabled ? "true" : "false", "Flujo deshabilitado");
                await UpsertConfig(db, "enlace_flujo_tipo_operacion", poTtl, "Tipo de operacion del flujo");
                await UpsertConfig(db, "enlace_flujo_requerimiento_producto", reqProducto ? "true" : "false", "Requerimiento por producto");
                return Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "comprasFlujo.SetConfigGlobal error.");
                return StatusCode((int)HttpStatusCode.InternalServerError, new { ok = false, error = "error-interno" });
            }
        }

        [HttpPost("upsert-requerimiento")]
        public async Task<IActionResult> UpsertRequerimiento([FromBody] JsonElement body)
        {
            try
            {
                // Unlike the body lookup above, this endpoint requires FinanzasOperacionId as a
                // JSON number; a string or missing value gives 400.
                var finOpId = body.TryGetProperty("FinanzasOperacionId", out var finEl) && finEl.ValueKind == JsonValueKind.Number
                    ? finEl.GetInt64()
                    : 0L;
                if (finOpId <= 0) return BadRequest(new { ok = false, error = "finOpId-requerido" });

                // These fields must be strings or absent; a number or boolean makes GetString
                // throw, and the request ends in the logged 500.
                var reqClaveProveedor = body.TryGetProperty("RequerimientoClaveProveedor", out var rcpEl) ? rcpEl.GetString() ?? "" : "";
                var reqRzProveedor = body.TryGetProperty("RequerimientoRazonSocialProveedor", out var rrsEl) ? rrsEl.GetString() ?? "" : "";
                var reqDepClave = body.TryGetProperty("RequerimientoDepartamentoClave", out var rdcEl) ? rdcEl.GetString() ?? "" : "";
                var reqProdClave = body.TryGetProperty("RequerimientoClaveProducto", out var rpcEl) ? rpcEl.GetString() ?? "" : "";
                DateTime? reqFecha = null;
                var reqFechaTxt = body.TryGetProperty("RequerimientoProgramadoPara", out var rpEl) ? rpEl.GetString() ?? "" : "";
                // The date is parsed with invariant culture and its time part dropped; missing or
                // unparseable text leaves it null.
                if (DateTime.TryParse(reqFechaTxt, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var d2))
                    reqFecha = d2.Date;

                using var db = SqlHelper.OpenConnection(_connectionString);
                // A request whose five requirement fields are all blank or missing deletes the
                // requirement instead of saving an empty one, and the reply carries removed =
                // true.
                if (string.IsNullOrWhiteSpace(reqClaveProveedor) && string.IsNullOrWhiteSpace(reqRzProveedor) &&
                    string.IsNullOrWhiteSpace(reqDepClave) && string.IsNullOrWhiteSpace(reqProdClave) && !reqFecha.HasValue)
                {
                    await db.EliminarRequerimientoFlujoAsync(finOpId, TimeoutSegBridge);
                    return Ok(new { ok = true, removed = true });
                }
                // An anonymous caller is recorded with an empty user name.
                await db.UpsertRequerimientoFlujoAsync(finOpId, NullIfEmpty(reqClaveProveedor), NullIfEmpty(reqRzProveedor), NullIfEmpty(reqDepClave), NullIfEmpty(reqProdClave), reqFecha, User?.Identity?.Name ?? "");
                return Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "comprasFlujo.UpsertRequerimiento error.");
                return StatusCode((int)HttpStatusCode.InternalServerError, new { ok = false, error = "error-interno" });
            }
        }
    }
}
