using System.Text;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        // ═══════════ CANCELAR — POST /api/facturas-sdk/cancelar ═══════════
        //   body: { "documentId": 370, "motivo": "02", "sustitucion": "" }
        //   02 = Comprobantes emitidos con errores sin relación
        //   01 = Errores con relación (requiere UUID sustituto)
        [HttpPost("cancelar")]
        public async Task<IActionResult> Cancelar([FromBody] System.Text.Json.JsonElement body)
        {
            try
            {
                if (!body.TryGetProperty("documentId", out var didProp))
                    return BadRequest(new { success = false, message = "documentId es requerido." });

                long docId = 0;
                // GetInt64 throws for strings, fractions and values outside the long range, so
                // "370" in quotes is rejected.
                try { docId = didProp.GetInt64(); }
                catch { return BadRequest(new { success = false, message = "documentId inválido." }); }

                if (docId <= 0)
                    return BadRequest(new { success = false, message = "documentId debe ser > 0." });

                // A missing or JSON-null motivo falls back to "02". A non-string value makes
                // GetString throw, which reaches the outer catch as a 500 rather than a 400.
                var motivo = body.TryGetProperty("motivo", out var mP) ? (mP.GetString() ?? "02") : "02";
                var sustitucion = body.TryGetProperty("sustitucion", out var sP) ? (sP.GetString() ?? "") : "";

                // Validar motivo SAT
                var motivosValidos = new HashSet<string> { "01", "02", "03", "04" };
                if (!motivosValidos.Contains(motivo))
                    return BadRequest(new { success = false, message = $"Motivo SAT inválido: '{motivo}'. Use 01, 02, 03 o 04." });

                // Motivos other than 01 may still send a sustitución, which is checked below and
                // forwarded.
                if (motivo == "01" && string.IsNullOrWhiteSpace(sustitucion))
                    return BadRequest(new { success = false, message = "El motivo '01 - Errores con relación' requiere el UUID de la factura sustituta. Primero crea la factura corregida, copia su UUID y vuelve a intentar." });

                // Si hay sustitución, validar formato UUID
                if (!string.IsNullOrWhiteSpace(sustitucion))
                {
                    // Guid.TryParse also accepts the braced and unhyphenated forms, so the value
                    // is forwarded as typed and may not match the format in the message.
                    if (!Guid.TryParse(sustitucion, out _))
                        return BadRequest(new { success = false, message = $"UUID sustituto inválido: '{sustitucion}'. Debe tener formato XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX." });
                }

                // ── Pre-validación 1: la factura existe y ya está timbrada? ──
                try
                {
                    using var db = new SqlConnection(_connectionString);
                    var preFactura = await db.QueryFirstOrDefaultAsync(@"
                        SELECT d.DocumentID, d.Total, cfd.CFDStatusID, cfd.CFDIFolioFiscal,
                               cfd.CFDCancelledStatusID, ISNULL(cfd.CFDCancelStatusError,'') AS CFDCancelStatusError
                        FROM docDocument d WITH(NOLOCK)
                        LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON cfd.DocumentID = d.DocumentID
                        WHERE d.DocumentID = @id", new { id = docId });

                    if (preFactura == null)
                        return NotFound(new { success = false, message = $"Factura {docId} no existe." });

                    // A null or zero CFDCancelledStatusID counts as not cancelled. Any positive
                    // value blocks a second cancellation.
                    if (preFactura.CFDCancelledStatusID != null && (int)preFactura.CFDCancelledStatusID > 0)
                        return BadRequest(new { success = false, message = $"La factura {docId} ya está cancelada (CFDCancelledStatusID={preFactura.CFDCancelledStatusID})." });

                    // Only CFDStatusID 3 passes. The LEFT JOIN gives null CFD columns when a
                    // document has no docDocumentCFD row, so such a document is rejected here.
                    if (preFactura.CFDStatusID == null || (int)preFactura.CFDStatusID != 3)
                        return BadRequest(new { success = false, message = $"La factura {docId} no está timbrada (CFDStatusID={preFactura.CFDStatusID ?? 0}). Solo se cancelan facturas timbradas." });

                    var uuidOriginal = (preFactura.CFDIFolioFiscal as string) ?? "";
                    if (string.IsNullOrWhiteSpace(uuidOriginal) || uuidOriginal == "00000000-0000-0000-0000-000000000000")
                        return BadRequest(new { success = false, message = $"La factura {docId} no tiene UUID válido del SAT (tiene '{uuidOriginal}'). Si el PAC está en modo prueba, no se puede cancelar." });
                }
                catch (Exception valEx)
                {
                    // Any exception in this block is only logged, including a failed query or a
                    // failed cast of the status columns, and the request still goes to the bridge.
                    // Only the explicit returns above stop the cancellation.
                    _logger.LogWarning(valEx, "No se pudo pre-validar factura {Id} antes de cancelar", docId);
                    // Si la pre-validación falla por query, dejamos que el bridge decida
                }

                using var client = _bridgeFactory.Create();
                // The timeout is set before the first request because HttpClient does not allow
                // changing it after sending. The bridge gets up to 180 s to answer.
                client.Timeout = TimeSpan.FromSeconds(180);
                var url = $"sdk/cancelar?id={docId}&motivo={Uri.EscapeDataString(motivo)}&sustitucion={Uri.EscapeDataString(sustitucion)}";
                _logger.LogInformation("Cancelación factura {Id} motivo={Motivo} sustitucion={Sust}", docId, motivo, sustitucion);
                var response = await client.PostAsync(url, null);
                var content = await response.Content.ReadAsStringAsync();

                // A success body is re-serialized as parsed JSON. Any other status is passed
                // through with the bridge's raw text.
                if (response.IsSuccessStatusCode)
                    return Ok(System.Text.Json.JsonSerializer.Deserialize<dynamic>(content));
                else
                    return StatusCode((int)response.StatusCode, content);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en /api/facturas-sdk/cancelar");
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }

        // ═══════════ CONTABILIDAD — conteo de pólizas ═══════════
        //
        // GET /api/facturas-sdk/contabilidad/phantoms-count
        //
        // Devuelve conteos de accPoliza sin DeletedOn:
        //   - Pendientes     = pólizas sin SynchronizedOn
        //   - Sincronizadas  = pólizas con SynchronizedOn
        //   - Total          = todas las pólizas
        [HttpGet("contabilidad/phantoms-count")]
        public async Task<IActionResult> ContabilidadPhantomsCount()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Each count is a separate NOLOCK read, so Pendientes + Sincronizadas is not
                // guaranteed to equal Total.
                var stats = await db.QuerySingleAsync<dynamic>(@"
                    SELECT
                        (SELECT COUNT(*) FROM accPoliza WITH(NOLOCK)
                         WHERE SynchronizedOn IS NULL AND DeletedOn IS NULL) AS Pendientes,
                        (SELECT COUNT(*) FROM accPoliza WITH(NOLOCK)
                         WHERE SynchronizedOn IS NOT NULL AND DeletedOn IS NULL) AS Sincronizadas,
                        (SELECT COUNT(*) FROM accPoliza WITH(NOLOCK)
                         WHERE DeletedOn IS NULL) AS Total");
                return Ok(new { success = true, data = stats });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "phantoms-count fallo");
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }

        // POST /api/facturas-sdk/contabilidad/resync-poliza/{polizaId}
        [HttpPost("contabilidad/resync-poliza/{polizaId:long}")]
        public async Task<IActionResult> ContabilidadResyncPoliza(long polizaId)
        {
            // Usa el helper privado (lógica reutilizable)
            var cid = Guid.NewGuid().ToString("N")[..8];
            try
            {
                using var db = new SqlConnection(_connectionString);
                // The 8-character cid is passed on so the helper's work and the failure log below
                // share one tag.
                var result = await ResyncPolizaInternalAsync(db, polizaId, cid);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[{Cid}] resync-poliza {Pid} fallo", cid, polizaId);
                return StatusCode(500, new { success = false, error = ex.Message, polizaId });
            }
        }
    }
}
