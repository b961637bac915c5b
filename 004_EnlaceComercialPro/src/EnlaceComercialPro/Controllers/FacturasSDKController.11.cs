using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Helper interno: delega a Bridge api/contabilidad/crear-poliza para recrear
        /// la poliza que esta en SQL pero no en SDK Visual (huerfana o nunca inyectada).
        ///
        /// Pipeline:
        ///   1. SELECT accPoliza + accPolizaTransaccion por @pid
        ///   2. Validar integridad (existe, tiene >=1 transaccion, no esta ya sincronizada)
        ///   3. POST a Bridge api/contabilidad/crear-poliza con el payload
        ///   4. Si OK: UPDATE accPoliza SET SynchronizedOn=GETDATE()
        ///   5. Retornar {ok, polizaId, guid} al cliente
        /// </summary>
        private async Task<object> ResyncPolizaInternalAsync(SqlConnection db, long polizaId, string cid)
        {
            // 1) Traer poliza
            var pol = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT PolizaID, Tipo, Num, Fecha, Concepto, Ejercicio, Periodo, SynchronizedOn
                FROM accPoliza WITH(NOLOCK)
                WHERE PolizaID = @pid AND DeletedOn IS NULL", new { pid = polizaId });

            if (pol == null)
                return new { ok = false, polizaId, error = "Poliza no existe o esta eliminada" };

            // A non-null SynchronizedOn blocks re-sending, so this path never posts the same entry
            // twice; clear the column to force another send.
            if (pol.SynchronizedOn != null)
                return new { ok = false, polizaId, error = "Ya sincronizada — limpia SynchronizedOn primero si quieres re-inyectar" };

            // 2) Traer transacciones
            var transacciones = (await db.QueryAsync<dynamic>(@"
                SELECT NumCta, Concepto, Debe, Haber, Moneda, Referencia
                FROM accPolizaTransaccion WITH(NOLOCK)
                WHERE PolizaID = @pid
                ORDER BY PolizaTransaccionID", new { pid = polizaId })).ToList();

            if (transacciones.Count == 0)
                return new { ok = false, polizaId, error = "Poliza sin transacciones — esqueleto huerfano" };

            // 3) Payload al Bridge
            var trans = transacciones.Select(t => (object)new
            {
                // A line with Debe above zero goes as a charge (-1) for the Debe amount, and any
                // other line goes as a credit (1) for the Haber amount. Example: Debe 0, Haber
                // 150.00 gives Naturaleza 1, Importe 150.0.
                CuentaSAT = (string)t.NumCta,
                Naturaleza = (int)(((decimal)t.Debe) > 0 ? -1 : 1), // -1=Cargo, 1=Abono (convencion SDK)
                Importe = (double)((decimal)t.Debe > 0 ? (decimal)t.Debe : (decimal)t.Haber),
                Concepto = (string)(t.Referencia ?? ""),
                RefComprobante = (string)(t.Concepto ?? pol.Concepto ?? "")
            }).ToList();

            var payload = new
            {
                Fecha = ((DateTime)pol.Fecha).ToString("yyyy-MM-dd"),
                Tipo = (int)pol.Tipo,
                Referencia = "",
                Concepto = (string)(pol.Concepto ?? ""),
                Transacciones = trans
            };

            using var bridgeClient = _bridgeFactory.Create();
            HttpResponseMessage bridgeResponse;
            string bridgeContent;
            try
            {
                var body = new StringContent(System.Text.Json.JsonSerializer.Serialize(payload), System.Text.Encoding.UTF8, "application/json");
                bridgeResponse = await bridgeClient.PostAsync("api/contabilidad/crear-poliza", body);
                bridgeContent = await bridgeResponse.Content.ReadAsStringAsync();
            }
            catch (Exception ex)
            {
                // Network failures and timeouts end here before anything is written, so the call
                // can be repeated.
                _logger.LogWarning(ex, "[{Cid}] resync poliza {Pid}: Bridge unreachable", cid, polizaId);
                return new { ok = false, polizaId, error = "Bridge no responde: " + ex.Message };
            }

            // Bridge puede responder 200 con {success:false,...} o 500 con {error:...}.
            // Evaluamos ambas fuentes — no basta con el status code HTTP.
            bool bridgeOk = false;
            string? bridgeGuid = null;
            string? bridgeError = null;
            try
            {
                using var doc = System.Text.Json.JsonDocument.Parse(bridgeContent);
                var root = doc.RootElement;
                if (root.TryGetProperty("success", out var sucEl) && sucEl.ValueKind == System.Text.Json.JsonValueKind.True)
                {
                    bridgeOk = true;
                    if (root.TryGetProperty("guid", out var gEl)) bridgeGuid = gEl.GetString();
                }
                else if (root.TryGetProperty("error", out var errEl))
                {
                    bridgeError = errEl.GetString();
                }
            }
            catch
            {
                // This covers empty or non-JSON bodies, and a JSON root that is not an object,
                // where TryGetProperty throws. The HTTP status is still returned to the caller.
                bridgeError = "Respuesta no-JSON del Bridge";
            }

            // Success needs all three: a 2xx status, success set to true, and a non-blank guid. A
            // true success without a guid still counts as a rejection.
            if (bridgeResponse.IsSuccessStatusCode && bridgeOk && !string.IsNullOrWhiteSpace(bridgeGuid))
            {
                // 4) Marcar SynchronizedOn = GETDATE().
                if (db.State != System.Data.ConnectionState.Open) await db.OpenAsync();
                // The mark is written only after the bridge confirms, so a failed send leaves the
                // entry open for retry. If this UPDATE throws, the engine already holds the entry
                // while SynchronizedOn stays null.
                await db.ExecuteAsync(
                    "UPDATE accPoliza SET SynchronizedOn = GETDATE() WHERE PolizaID = @pid",
                    new { pid = polizaId });

                _logger.LogInformation("[{Cid}] resync poliza {Pid}: OK (guid={Guid})", cid, polizaId, bridgeGuid);
                return new { ok = true, polizaId, guid = bridgeGuid };
            }

            _logger.LogWarning("[{Cid}] resync poliza {Pid}: Bridge rechazo (HTTP {Status}, ok={Ok}, error={Err})",
                cid, polizaId, (int)bridgeResponse.StatusCode, bridgeOk, bridgeError);
            return new { ok = false, polizaId, status = (int)bridgeResponse.StatusCode, bridgeError = bridgeError ?? "Bridge no devolvio success+guid" };
        }
    }
}
