/*
 * Actions that only the older copy of this controller (Controllers/FacturasSDKController*.cs, left
 * out of the build) has, carried here unchanged so no job is lost: SAT cancellation through the
 * bridge (.9), accounting-entry resync to the ERP (.9, .10, .11), the cancellation receipt (.13),
 * the document detail (.19), payments, balances, banks, counter-receipt invoices and the
 * invoice-number search (.Listar), and the bulk SAT catalogues, salespeople, warehouses, payment
 * terms, customers and an invoice's accounting entry (main part; its SAT catalogue and CFDI-relation
 * actions repeat the built CatalogoSatYRelaciones piece). The older copy's class-level role rule stands on each carried action.
 */
using System.Text;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        // ── from Controllers/FacturasSDKController.9.cs
        // ═══════════ CANCELAR — POST /api/facturas-sdk/cancelar ═══════════
        //   body: { "documentId": 370, "motivo": "02", "sustitucion": "" }
        //   02 = Comprobantes emitidos con errores sin relación
        //   01 = Errores con relación (requiere UUID sustituto)
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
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
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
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
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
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
                return Ok(await ResyncPolizaInternalAsync(db, polizaId, cid));
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[{Cid}] resync-poliza {Pid} fallo", cid, polizaId);
                return StatusCode(500, new { success = false, error = ex.Message, polizaId });
            }
        }

        // ── from Controllers/FacturasSDKController.10.cs
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpPost("contabilidad/resync-batch")]
        public async Task<IActionResult> ContabilidadResyncBatch([FromQuery] int limit = 100)
        {
            // The first 8 hex characters of a new GUID tag every log line of this batch.
            var cid = Guid.NewGuid().ToString("N")[..8];
            // Out-of-range values fall back to 100 rather than clamping, so limit=5000 runs 100
            // entries.
            if (limit <= 0 || limit > 1000) limit = 100;
            int exitos = 0, fallos = 0;
            var detalles = new List<object>();

            try
            {
                using var db = new SqlConnection(_connectionString);
                await db.OpenAsync();

                // ToList closes the reader before the loop reuses the same connection for each
                // entry.
                var ids = (await db.QueryAsync<long>(@"
                    SELECT TOP (@lim) PolizaID
                    FROM accPoliza WITH(NOLOCK)
                    WHERE SynchronizedOn IS NULL AND DeletedOn IS NULL
                    ORDER BY PolizaID ASC", new { lim = limit })).ToList();

                _logger.LogInformation("[{Cid}] resync-batch arrancando {N} polizas", cid, ids.Count);

                foreach (var pid in ids)
                {
                    var r = await ResyncPolizaInternalAsync(db, pid, cid);
                    if (((dynamic)r).ok == true) exitos++; else fallos++;
                    detalles.Add(r);
                }

                _logger.LogInformation("[{Cid}] resync-batch fin: {Ok} ok, {Fail} fallos", cid, exitos, fallos);
                return Ok(new { success = true, total = ids.Count, exitos, fallos, detalles });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[{Cid}] resync-batch fallo", cid);
                // The counts and details cover only the entries finished before the exception.
                return StatusCode(500, new { success = false, message = ex.Message, exitos, fallos, detalles });
            }
        }

        // ── from Controllers/FacturasSDKController.11.cs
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
                Naturaleza = ((decimal)t.Debe) > 0 ? -1 : 1, // -1=Cargo, 1=Abono (convencion SDK)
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

        // ── from Controllers/FacturasSDKController.13.cs
        /// <summary>
        /// Access is limited by the controller-level roles and module requirement.
        /// </summary>
        [HttpGet("acuse-cancelacion/{documentId}")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> AcuseCancelacion(long documentId)
        {
            try
            {
                // The connection is disposed when the try block exits, including on the early
                // returns.
                using var db = new SqlConnection(_connectionString);
                // The issuer is the first business entity with a non-empty certificate file. If
                // none has one, the cross join yields no rows and the request ends in NotFound. A
                // document whose customer row is missing also ends in NotFound, because the
                // customer join is inner.
                var doc = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT 
                        d.DocumentID,
                        ISNULL(d.FolioPrefix,'') + ISNULL(d.Folio,'') AS DocFolio,
                        d.DateDocument,
                        d.Total,
                        d.CancelledOn,
                        b.OfficialName AS Cliente,
                        b.BusinessEntityKey AS RFCCliente,
                        c.CFDIFolioFiscal AS UUID,
                        c.CFDiCancellationReasonID AS MotivoCancelacion,
                        c.CFDiCancellationReplacementFolio AS UUIDSustituto,
                        e.BusinessEntityKey AS RFCEmisor,
                        e.OfficialName AS NombreEmisor
                    FROM docDocument d WITH(NOLOCK)
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON d.BusinessEntityID = b.BusinessEntityID
                    LEFT JOIN docDocumentCFD c WITH(NOLOCK) ON d.DocumentID = c.DocumentID
                    CROSS JOIN (SELECT TOP 1 be.BusinessEntityKey, be.OfficialName 
                                FROM orgBusinessEntity be WITH(NOLOCK) 
                                INNER JOIN orgBusinessEntityCFD bc WITH(NOLOCK) ON be.BusinessEntityID = bc.BusinessEntityID
                                WHERE bc.CSDFileCER IS NOT NULL AND bc.CSDFileCER <> '') e
                    WHERE d.DocumentID = @documentId", new { documentId });

                if (doc == null) return NotFound(new { error = "Documento no encontrado." });
                // This check must come after the null check above. Only cancelled documents get a
                // receipt, and every later cast of CancelledOn depends on it being non-null.
                if (doc.CancelledOn == null) return BadRequest(new { error = "Este documento no está cancelado." });

                // Only codes 01 to 04 get a description. Any other non-null code is shown as
                // stored, and a null code is shown as "02 - No especificado".
                string motivoDesc = doc.MotivoCancelacion switch
                {
                    "01" => "01 - Comprobante emitido con errores con relación",
                    "02" => "02 - Comprobante emitido con errores sin relación",
                    "03" => "03 - No se llevó a cabo la operación",
                    "04" => "04 - Operación nominativa relacionada en factura global",
                    _ => doc.MotivoCancelacion ?? "02 - No especificado"
                };

                // Shown with day first and a 24-hour clock, e.g. "05/03/2024 14:07:09".
                string fechaCancelacion = ((DateTime)doc.CancelledOn).ToString("dd/MM/yyyy HH:mm:ss");
                string fechaDocumento = doc.DateDocument != null ? ((DateTime)doc.DateDocument).ToString("dd/MM/yyyy") : "--";
                // A null Total throws on this cast and ends in the 500 response. The es-MX culture
                // gives output such as 1234.5 → "$1,234.50".
                string totalFormateado = ((decimal)doc.Total).ToString("C2", new System.Globalization.CultureInfo("es-MX"));
                string uuid = (string)(doc.UUID ?? "Sin UUID");
                // Both a null replacement folio and an empty one show as "N/A".
                string uuidSustituto = !string.IsNullOrEmpty(doc.UUIDSustituto?.ToString()) ? doc.UUIDSustituto : "N/A";

                // In this verbatim interpolated string, CSS braces are doubled so they are not
                // read as holes. Every value taken from the database goes through EncodeHtmlText.
                // The script opens the print dialog as soon as the page loads.
                string html = $@"<!DOCTYPE html>
<html lang='es'>
<head>
    <meta charset='utf-8'>
    <title>Acuse de Cancelación - {EncodeHtmlText(doc.DocFolio)}</title>
    <style>
        * {{ margin: 0; padding: 0; box-sizing: border-box; }}
        body {{ font-family: 'Segoe UI', Tahoma, sans-serif; padding: 40px; background: #fff; color: #1a1a2e; font-size: 13px; }}
        .header {{ text-align: center; border-bottom: 3px solid #dc3545; padding-bottom: 20px; margin-bottom: 30px; }}
        .header h1 {{ font-size: 22px; color: #dc3545; margin-bottom: 4px; }}
        .header p {{ color: #666; font-size: 12px; }}
        .empresa {{ background: #f8f9fa; padding: 15px; border-radius: 8px; margin-bottom: 20px; }}
        .empresa h3 {{ font-size: 14px; color: #333; margin-bottom: 4px; }}
        .empresa p {{ font-size: 12px; color: #666; }}
        .section {{ margin-bottom: 20px; }}
        .section-title {{ font-size: 13px; font-weight: 700; color: #dc3545; text-transform: uppercase; letter-spacing: 1px; border-bottom: 1px solid #eee; padding-bottom: 6px; margin-bottom: 12px; }}
        table {{ width: 100%; border-collapse: collapse; }}
        table td {{ padding: 8px 12px; border-bottom: 1px solid #eee; }}
        table td:first-child {{ font-weight: 600; color: #555; width: 200px; }}
        table td:last-child {{ color: #1a1a2e; }}
        .uuid {{ font-family: 'Courier New', monospace; font-size: 14px; font-weight: 700; color: #dc3545; background: #fff5f5; padding: 6px 10px; border-radius: 4px; display: inline-block; }}
        .stamp {{ text-align: center; margin-top: 40px; padding-top: 20px; border-top: 2px dashed #ccc; }}
        .stamp p {{ font-size: 11px; color: #999; }}
        .badge-cancel {{ display: inline-block; background: #dc3545; color: #fff; padding: 4px 16px; border-radius: 20px; font-weight: 700; font-size: 12px; }}
        @@media print {{ body {{ padding: 20px; }} }}
    </style>
</head>
<body>
    <div class='header'>
        <h1>ACUSE DE CANCELACIÓN</h1>
        <p>Comprobante Fiscal Digital por Internet (CFDI 4.0)</p>
    </div>

    <div class='empresa'>
        <h3>{EncodeHtmlText(doc.NombreEmisor)}</h3>
        <p>RFC: {EncodeHtmlText(doc.RFCEmisor)}</p>
    </div>

    <div class='section'>
        <div class='section-title'>Datos del Comprobante Cancelado</div>
        <table>
            <tr><td>Folio</td><td><strong>{EncodeHtmlText(doc.DocFolio)}</strong></td></tr>
            <tr><td>UUID (Folio Fiscal)</td><td><span class='uuid'>{EncodeHtmlText(uuid)}</span></td></tr>
            <tr><td>Fecha de Emisión</td><td>{fechaDocumento}</td></tr>
            <tr><td>Total del Documento</td><td><strong>{totalFormateado}</strong></td></tr>
            <tr><td>Estatus</td><td><span class='badge-cancel'>CANCELADO</span></td></tr>
        </table>
    </div>

    <div class='section'>
        <div class='section-title'>Datos del Receptor</div>
        <table>
            <tr><td>Razón Social</td><td>{EncodeHtmlText(doc.Cliente)}</td></tr>
            <tr><td>RFC</td><td>{EncodeHtmlText(doc.RFCCliente)}</td></tr>
        </table>
    </div>

    <div class='section'>
        <div class='section-title'>Datos de la Cancelación</div>
        <table>
            <tr><td>Fecha de Cancelación</td><td><strong>{fechaCancelacion}</strong></td></tr>
            <tr><td>Motivo de Cancelación</td><td>{EncodeHtmlText(motivoDesc)}</td></tr>
            <tr><td>UUID Sustituto</td><td>{EncodeHtmlText(uuidSustituto)}</td></tr>
        </table>
    </div>

    <div class='stamp'>
        <p>Documento generado por Enlace Comercial Pro el {DateTime.Now:dd/MM/yyyy HH:mm:ss}</p>
        <p>Este acuse es un comprobante interno de cancelación. Para verificar el estatus oficial consulte el portal del SAT.</p>
    </div>

    <script>window.onload = function() {{ window.print(); }}</script>
</body>
</html>";
                return Content(html, "text/html");
            }
            catch (Exception ex) { return StatusCode(500, new { error = "Error generando acuse: " + ex.Message }); }
        }

        /// <summary>
        /// Null becomes an empty string, and markup characters in stored text are escaped before
        /// insertion.
        /// </summary>
        private static string EncodeHtmlText(object value)
        {
            return System.Net.WebUtility.HtmlEncode(value?.ToString() ?? string.Empty);
        }

        // ── from Controllers/FacturasSDKController.19.cs
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("detalle")]
        public async Task<IActionResult> GetDetalle(long id)
        {
            try
            {
                object? doc = null;
                object? imp = null;
                object? rel = null;
                object? cfdData = null;
                bool sdkOk = false;

                try
                {
                    using var client = _bridgeFactory.Create();
                    // A timeout throws, and the catch below treats it like an unreachable bridge,
                    // so the endpoint falls back to SQL within about 5 seconds.
                    client.Timeout = TimeSpan.FromSeconds(5);
                    var response = await client.GetAsync($"sdk/documento?id={id}");
                    // A non-success status is silently ignored and the SQL path is used instead.
                    if (response.IsSuccessStatusCode)
                    {
                        var json = await response.Content.ReadAsStringAsync();
                        var root = JsonSerializer.Deserialize<JsonElement>(json);

                        if (root.TryGetProperty("success", out var success) && success.GetBoolean())
                        {
                            // GetProperty throws if a property is missing, and the catch below
                            // handles it. Anything assigned before the throw keeps its value while
                            // sdkOk stays false.
                            doc = root.GetProperty("documento");
                            imp = root.GetProperty("impuestos");
                            rel = root.GetProperty("relaciones");
                            sdkOk = true;
                        }
                    }
                }
                catch (Exception)
                {
                    // SDK no disponible o falla - intentaremos SQL
                }

                // Fallback / Enriquecimiento SQL
                using var conn = new Microsoft.Data.SqlClient.SqlConnection(_connectionString);

                string sqlHeader = @"
                    SELECT
                        d.DocumentID,
                        ISNULL(d.FolioPrefix, '') AS FolioPrefix,
                        ISNULL(d.Folio, '') AS Folio,
                        ISNULL(d.FolioPrefix, '') + ISNULL(d.Folio, '') AS DocFolio,
                        d.DateDocument,
                        d.Title,
                        d.BusinessEntityID,
                        be.OfficialName AS BusinessEntityName,
                        be.BusinessEntityKey AS RfcCliente,
                        d.DepotID,
                        d.SalesRepContactID,
                        d.CurrencyID,
                        d.Rate,
                        d.CommercialRate,
                        d.PaymentTermID,
                        d.PaymentConditionID,
                        d.Total,
                        d.SubTotal,
                        d.TotalTax,
                        d.TotalDiscount,
                        d.CancelledOn
                    FROM docDocument d WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = d.BusinessEntityID
                    WHERE d.DocumentID = @id";

                var headerRow = await conn.QueryFirstOrDefaultAsync<dynamic>(sqlHeader, new { id });

                // Si SDK falló, la cabecera sale por completo desde SQL
                if (!sdkOk && headerRow != null)
                {
                    // When the SDK failed and no header row exists, doc stays null or keeps
                    // whatever the SDK call left in it.
                    doc = (IDictionary<string, object?>)headerRow;
                }
                else if (sdkOk && headerRow != null)
                {
                    // Convertir a Dictionary para poder mutar/agregar campos: JSON del SDK + columnas SQL
                    var dictMerged = new Dictionary<string, object?>();
                    // doc is always a JsonElement here because sdkOk is set only after the SDK
                    // assignments.
                    if (doc is JsonElement docJson)
                    {
                        foreach (JsonProperty prop in docJson.EnumerateObject())
                        {
                            // Every non-null SDK value is stored as text, so numbers and booleans
                            // become strings and nested objects become their raw JSON text.
                            dictMerged[prop.Name] = prop.Value.ValueKind != JsonValueKind.Null ? prop.Value.ToString() : null;
                        }
                    }
                    // SQL columns overwrite same-named SDK fields, while null or DBNull SQL values
                    // leave the SDK value in place. The database therefore wins wherever it has
                    // data.
                    foreach (var kvp in (IDictionary<string, object?>)headerRow)
                    {
                        if (kvp.Value != null && kvp.Value != DBNull.Value)
                            dictMerged[kvp.Key] = kvp.Value;
                    }
                    doc = dictMerged;
                }

                // Enriquecimiento de CFDI
                var cfdTables = new HashSet<string>(
                    await conn.QueryAsync<string>(
                        @"SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='docDocumentCFD'"),
                    StringComparer.OrdinalIgnoreCase);

                var desiredCfd = new List<string> {
                    "DocumentID", "RFC", "MetodoPago", "FormaPago", "Anexo20Ver", "LugarExpedicion",
                    "CFDStatusID", "CFDIFolioFiscal", "CFDIFechaCertificacion", "CFDStatusError", "TipoComprobanteID"
                };
                // Optional columns are added only when the table has them. The fixed list above
                // must all exist, otherwise the query throws and cfdData stays null.
                if (cfdTables.Contains("ReceptorUsoCFDI")) desiredCfd.Add("ReceptorUsoCFDI");
                if (cfdTables.Contains("UsoCFDI")) desiredCfd.Add("UsoCFDI");
                if (cfdTables.Contains("RegimenFiscalReceptor")) desiredCfd.Add("RegimenFiscalReceptor");
                if (cfdTables.Contains("DomicilioFiscalReceptor")) desiredCfd.Add("DomicilioFiscalReceptor");
                if (cfdTables.Contains("Exportacion")) desiredCfd.Add("Exportacion");

                try
                {
                    string sqlCfd = $"SELECT {string.Join(", ", desiredCfd)} FROM docDocumentCFD WITH(NOLOCK) WHERE DocumentID = @id";
                    var cfdExtra = await conn.QueryFirstOrDefaultAsync<dynamic>(sqlCfd, new { id });
                    if (cfdExtra != null)
                    {
                        cfdData = (IDictionary<string, object?>)cfdExtra;
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogDebug(ex, "No se pudo leer docDocumentCFD para doc {Id}", id);
                }

                // Enriquecimiento de CFDi SAT (docDocumentCFDiSAT)
                try
                {
                    // The table is probed first so that databases without it skip the query
                    // instead of logging an error.
                    var satTables = await conn.QueryFirstOrDefaultAsync<int?>(
                        @"SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='docDocumentCFDiSAT'");
                    if (satTables != null)
                    {
                        var satCols = new HashSet<string>(
                            await conn.QueryAsync<string>(
                                @"SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='docDocumentCFDiSAT'"),
                            StringComparer.OrdinalIgnoreCase);

                        var satDesired = new List<string>();
                        if (satCols.Contains("RegimenFiscalReceptor")) satDesired.Add("RegimenFiscalReceptor");
                        if (satCols.Contains("UsoCFDI")) satDesired.Add("UsoCFDI AS SatUsoCFDI");
                        if (satCols.Contains("MetodoPago")) satDesired.Add("MetodoPago AS SatMetodoPago");
                        if (satCols.Contains("FormaPago")) satDesired.Add("FormaPago AS SatFormaPago");
                        if (satCols.Contains("DomicilioFiscalReceptor")) satDesired.Add("DomicilioFiscalReceptor AS SatDomicilioFiscalReceptor");

                        // DocumentID is required because the query filters on it. Without any
                        // wanted column, no query is sent.
                        if (satDesired.Count > 0 && satCols.Contains("DocumentID"))
                        {
                            string sqlSat = $"SELECT TOP 1 {string.Join(", ", satDesired)} FROM docDocumentCFDiSAT WITH(NOLOCK) WHERE DocumentID = @id";
                            var satExtra = await conn.QueryFirstOrDefaultAsync<dynamic>(sqlSat, new { id });
                            if (satExtra != null)
                            {
                                var satDict = (IDictionary<string, object?>)satExtra;
                                var hcSat = cfdData as IDictionary<string, object?>;
                                if (hcSat == null)
                                {
                                    hcSat = new Dictionary<string, object?>();
                                    cfdData = hcSat;
                                }
                                foreach (var kvp in satDict)
                                {
                                    // No sobreescribir claves que ya tienen valor (salvo cadena vacía)
                                    if (hcSat.ContainsKey(kvp.Key) && hcSat[kvp.Key] != null && !(hcSat[kvp.Key] is string existing && string.IsNullOrEmpty(existing))) continue;
                                    hcSat[kvp.Key] = kvp.Value;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogDebug(ex, "Lectura docDocumentCFDiSAT fallo doc {Id} (no fatal)", id);
                }

                // MXN stays the code when the lookup fails or returns an empty key.
                string currencyCode = "MXN";

                try
                {
                    // 3 is used when doc has no CurrencyID. A value that does not parse sets
                    // currencyId to 0, because TryParse writes 0 on failure.
                    long currencyId = 3;

                    if (doc is IDictionary<string, object?> dMap && dMap.TryGetValue("CurrencyID", out var cidObj) && cidObj != null)
                    {
                        long.TryParse(cidObj.ToString(), out currencyId);
                    }

                    var fetchedCurrencyCode = await conn.QueryFirstOrDefaultAsync<string>(
                        @"
                        SELECT TOP 1 CurrencyKey FROM engCurrency WITH(NOLOCK) WHERE CurrencyID = @cid",
                        new { cid = currencyId });

                    if (!string.IsNullOrWhiteSpace(fetchedCurrencyCode))
                        currencyCode = fetchedCurrencyCode;
                }
                catch (Exception ex)
                {
                    _logger.LogDebug(ex, "engCurrency lookup fallo");
                }

                // Only a dictionary doc receives CurrencyCode. A null doc or a leftover
                // JsonElement is sent without it.
                if (doc is IDictionary<string, object?> dictCur)
                {
                    dictCur["CurrencyCode"] = currencyCode;
                }

                // Detalles desde SQL
                var items = await conn.QueryAsync<dynamic>(@"
                    SELECT
                        di.DocumentItemID,
                        di.ProductID,
                        di.ProductKey,
                        di.Description,
                        di.Quantity,
                        di.UnitPrice,
                        di.Total,
                        ISNULL(di.DiscountPerc, 0) AS DiscountPerc,
                        ISNULL(di.TaxPerc, p.TaxPerc) AS TaxPerc,
                        di.Unit,
                        di.ClaveUnidad,
                        ISNULL(di.ObjetoImpuesto, '02') AS ObjetoImpuesto,
                        ISNULL(sat.ClaveProdServ, p.ClaveProdServ) AS ClaveProdServ,
                        ISNULL(sat.Descuento, 0) AS Descuento,
                        sat.IVAPerc, sat.IEPSPerc
                    FROM docDocumentItem di WITH(NOLOCK)
                    LEFT JOIN orgProduct p WITH(NOLOCK) ON di.ProductID = p.ProductID
                    LEFT JOIN docDocumentItemCFDiSAT sat WITH(NOLOCK) ON sat.ItemID = di.DocumentItemID
                    WHERE di.DocumentID = @id
                      AND (di.DeletedOn IS NULL OR di.DeletedOn < '1900-01-01')", new { id });

                // Taxes come from SQL only when the SDK supplied none. A JSON null "impuestos" is
                // still a non-null JsonElement and suppresses this query.
                if (imp == null)
                {
                    imp = await conn.QueryAsync<dynamic>(
                        @"SELECT TaxTypeName, TaxPerc, Amount, TaxBase FROM docDocumentTaxDetail WITH(NOLOCK) WHERE DocumentID = @id", new { id });
                }

                return Ok(new { documento = doc, cfd = cfdData, items = items, impuestos = imp, relaciones = rel });
            }
            catch (Exception ex)
            {
                // Failures in the header, currency-independent item or tax queries, or the
                // connection, end up here. Only the SDK, CFD, SAT and currency steps are allowed
                // to fail without stopping the response.
                return StatusCode(500, new { success = false, message = "Error en Detalle Factura (SQL): " + ex.Message });
            }
        }

        // ── from Controllers/FacturasSDKController.Listar.cs
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("pagos/{documentId}")]
        public async Task<IActionResult> GetPagos(long documentId)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                var pagos = await db.QueryAsync(@"
                    SELECT dp.DocumentPaymentID, dp.Amount, dp.DateOperation, 
                        dp.PartialityNumber, dp.SaldoAnterior, dp.SaldoInsoluto, dp.Comments,
                        fo.FinancialOperationID, fo.Description, fo.Reference, fo.PartialityTotal,
                        fo.DocumentNumber AS RepFolio,
                        ISNULL(fe.FinancialEntityName, '') AS BancoNombre,
                        fo.CancelledOn, dp.DeletedOn,
                        cfd.CFDIFolioFiscal AS RepUUID,
                        CASE 
                            WHEN cfd.CFDIFolioFiscal IS NOT NULL AND cfd.CFDIFolioFiscal <> '' THEN 'Timbrado'
                            ELSE 'Pendiente'
                        END AS RepEstatus
                    FROM docDocumentPayment dp WITH(NOLOCK)
                    INNER JOIN docFinancialOperation fo WITH(NOLOCK) ON dp.FinancialOperationID = fo.FinancialOperationID
                    LEFT JOIN orgFinancialEntity fe WITH(NOLOCK) ON fo.FinancialEntityID = fe.FinancialEntityID
                    LEFT JOIN vwLBSDocFinancialCustomerPaymentList vw WITH(NOLOCK) ON fo.FinancialOperationID = vw.FinancialOperationID
                    LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON fo.FinancialOperationID = cfd.FinancialOperationID
                    WHERE dp.DocumentID = @id AND dp.DeletedOn IS NULL
                    ORDER BY dp.DateOperation DESC", new { id = documentId });
                return Ok(pagos);
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpPost("saldos")]
        public async Task<IActionResult> GetSaldos([FromBody] System.Text.Json.JsonElement body)
        {
            try
            {
                var ids = body.GetProperty("ids").EnumerateArray()
                    .Select(x => x.GetInt64()).ToList();
                using var db = new SqlConnection(_connectionString);
                var saldos = await db.QueryAsync(@"
                    SELECT d.DocumentID, d.FolioPrefix+d.Folio AS Folio, 
                        d.Total, d.BusinessEntityID,
                        b.OfficialName AS ClienteNombre,
                        ROUND(d.Total - ISNULL(pa.SumaPagos, 0), 2) AS SaldoPendiente
                    FROM docDocument d
                    INNER JOIN orgBusinessEntity b ON d.BusinessEntityID = b.BusinessEntityID
                    OUTER APPLY (
                        SELECT SUM(dp.Amount) AS SumaPagos
                        FROM docDocumentPayment dp
                        INNER JOIN docFinancialOperation fo ON dp.FinancialOperationID = fo.FinancialOperationID
                        WHERE dp.DocumentID = d.DocumentID AND dp.Amount > 0
                          AND fo.CancelledOn IS NULL AND fo.DeletedOn IS NULL
                    ) pa
                    WHERE d.DocumentID IN @ids AND d.DeletedOn IS NULL",
                    new { ids }
                );
                return Ok(saldos);
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("bancos")]
        public async Task<IActionResult> GetBancos()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                var bancos = await db.QueryAsync(@"
                    SELECT FinancialEntityID as id, FinancialEntityName as nombre
                    FROM orgFinancialEntity WITH(NOLOCK)
                    WHERE DeletedOn IS NULL
                    ORDER BY FinancialEntityName");
                return Ok(bancos);
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("contra-recibo/{crId}")]
        public async Task<IActionResult> GetFacturasContraRecibo(int crId)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                var facturas = await db.QueryAsync(@"
                    SELECT d.DocumentID, ISNULL(d.FolioPrefix,'') + d.Folio AS Folio,
                        d.Total, d.BusinessEntityID,
                        b.OfficialName AS ClienteNombre,
                        ROUND(d.Total - ISNULL(pa.SumaPagos, 0), 2) AS SaldoPendiente,
                        cr.FechaCR, df.IdContraRecibo
                    FROM ECP_DetalleFacturas df
                    INNER JOIN ECP_ContraRecibos cr ON df.IdContraRecibo = cr.IdContraRecibo
                    -- El JOIN compara Folio y FolioPrefix: con series A y B con el mismo número,
                    -- comparar solo Folio podía enlazar la factura equivocada.
                    INNER JOIN docDocument d ON d.Folio = df.Folio 
                                            AND ISNULL(d.FolioPrefix,'') = ISNULL(df.FolioPrefix,'') 
                                            AND d.ModuleID = 21 AND d.DeletedOn IS NULL
                    INNER JOIN orgBusinessEntity b ON d.BusinessEntityID = b.BusinessEntityID
                    OUTER APPLY (
                        SELECT SUM(dp.Amount) AS SumaPagos
                        FROM docDocumentPayment dp
                        INNER JOIN docFinancialOperation fo ON dp.FinancialOperationID = fo.FinancialOperationID
                        WHERE dp.DocumentID = d.DocumentID AND dp.Amount > 0
                          AND fo.CancelledOn IS NULL AND fo.DeletedOn IS NULL
                    ) pa
                    WHERE df.IdContraRecibo = @crId
                    ORDER BY df.Orden", new { crId });

                if (!facturas.Any())
                    return NotFound(new { error = $"No se encontraron facturas para el contra-recibo #{crId}" });

                return Ok(facturas);
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpPost("buscar-folios")]
        public async Task<IActionResult> BuscarPorFolios([FromBody] System.Text.Json.JsonElement body)
        {
            try
            {
                var foliosStr = body.GetProperty("folios").GetString() ?? "";
                var folios = foliosStr.Split(new[] { ',', ';', '\n', '\r', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(f => f.Trim()).Where(f => f.Length > 0).Distinct().ToList();

                if (!folios.Any())
                    return BadRequest(new { error = "No se proporcionaron folios" });

                using var db = new SqlConnection(_connectionString);
                var resultados = await db.QueryAsync(@"
                    SELECT d.DocumentID, ISNULL(d.FolioPrefix,'') + d.Folio AS Folio,
                        d.Total, d.BusinessEntityID,
                        b.OfficialName AS ClienteNombre,
                        ROUND(d.Total - ISNULL(pa.SumaPagos, 0), 2) AS SaldoPendiente
                    FROM docDocument d
                    INNER JOIN orgBusinessEntity b ON d.BusinessEntityID = b.BusinessEntityID
                    OUTER APPLY (
                        SELECT SUM(dp.Amount) AS SumaPagos
                        FROM docDocumentPayment dp
                        INNER JOIN docFinancialOperation fo ON dp.FinancialOperationID = fo.FinancialOperationID
                        WHERE dp.DocumentID = d.DocumentID AND dp.Amount > 0
                          AND fo.CancelledOn IS NULL AND fo.DeletedOn IS NULL
                    ) pa
                    WHERE (d.Folio IN @folios OR ISNULL(d.FolioPrefix,'') + d.Folio IN @folios)
                      AND d.ModuleID = 21 AND d.DeletedOn IS NULL
                    ORDER BY d.Folio", new { folios });

                return Ok(resultados);
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        // ── from Controllers/FacturasSDKController.cs
        /// <summary>
        /// Catálogos SAT masivos (clave-prod-serv / clave-unidad) con búsqueda.
        /// Proxea al SDK Bridge.
        /// </summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("catalogo-sat/{subcat}")]
        public async Task<IActionResult> CatalogoSATMasivo(string subcat, [FromQuery] string q = "", [FromQuery] int limit = 20)
        {
            // Trimming and lowercasing happen before the check, so "Clave-Unidad " is accepted as
            // "clave-unidad".
            subcat = (subcat ?? "").Trim().ToLowerInvariant();
            if (subcat != "clave-prod-serv" && subcat != "clave-unidad")
            {
                return NotFound(new { ok = false, error = $"Subcatalogo SAT no existe: {subcat}", disponibles = new[] { "clave-prod-serv", "clave-unidad" } });
            }

            try
            {
                using var client = _bridgeFactory.Create();
                // Timeout expiry throws, so a slow bridge ends in the 503 branch rather than
                // holding the request.
                client.Timeout = TimeSpan.FromSeconds(8);
                // q is escaped, so "caja & tapa" is sent as "caja%20%26%20tapa" instead of
                // splitting the query string. limit passes through unchecked.
                var qs = $"?q={Uri.EscapeDataString(q ?? "")}&limit={limit}";
                var response = await client.GetAsync($"sdk/catalogo-sat/{subcat}{qs}");
                var content = await response.Content.ReadAsStringAsync();
                // The bridge body is relayed as-is with status 200, whatever status the bridge
                // returned. Only exceptions reach the 503 path.
                return Content(content, "application/json", System.Text.Encoding.UTF8);
            }
            catch (Exception ex)
            {
                // This also covers connection refusal and timeouts, not only bridge errors.
                _logger.LogWarning(ex, "Catalogo SAT masivo {Sub} no disponible (bridge caido?)", subcat);
                return StatusCode(503, new { ok = false, error = "Bridge no disponible. Reintenta cuando el SDK Bridge este corriendo.", detalle = ex.Message });
            }
        }

        /// <summary>Lista de vendedores desde orgEmployee.</summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("vendedores")]
        public async Task<IActionResult> Vendedores()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // NOLOCK reads can include uncommitted rows. DeletedOn IS NULL leaves out
                // soft-deleted rows.
                var rows = await db.QueryAsync<object>(@"
                    SELECT e.EmployeeID AS id,
                           e.BusinessEntityID AS businessEntityId,
                           ISNULL(be.OfficialName, e.EmployeeNumber) AS nombre,
                           e.EmployeeNumber AS numero
                    FROM orgEmployee e WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = e.BusinessEntityID
                    WHERE e.DeletedOn IS NULL
                    ORDER BY ISNULL(be.OfficialName, e.EmployeeNumber)");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error consultando vendedores");
                // Any database failure yields 200 with an empty list, so the caller cannot tell an
                // error from no data.
                return Ok(Array.Empty<object>());
            }
        }

        /// <summary>Almacenes desde el Bridge. Si el Bridge no responde con éxito,
        /// caemos a SELECT a BD directa.</summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("almacenes")]
        public async Task<IActionResult> Almacenes()
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(3);
                var response = await client.GetAsync("sdk/almacenes");
                // A non-success status falls through to the database query, the same as an
                // exception.
                if (response.IsSuccessStatusCode)
                {
                    var content = await response.Content.ReadAsStringAsync();
                    return Content(content, "application/json");
                }
            }
            catch (Exception ex)
            {
                // Debug level is used because a missing bridge is an expected path that the SQL
                // query below handles.
                _logger.LogDebug(ex, "Bridge no disponible para almacenes, fallback a BD");
            }

            // Fallback: DB directa
            try
            {
                using var db = new SqlConnection(_connectionString);
                var rows = await db.QueryAsync<object>(@"
                    SELECT DepotID AS id, CAST(DepotID AS NVARCHAR(20)) AS clave, DepotName AS nombre
                    FROM orgDepot WITH(NOLOCK)
                    WHERE DeletedOn IS NULL
                    ORDER BY DepotName");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error consultando almacenes (fallback BD)");
                return Ok(Array.Empty<object>());
            }
        }

        /// <summary>
        /// Lista condiciones de pago via bridge. Si el bridge no responde con éxito,
        /// caemos a SELECT directo a BD (tabla engPaymentTerm).
        /// </summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("condiciones-pago")]
        public async Task<IActionResult> CondicionesPago()
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(3);
                var response = await client.GetAsync("sdk/condiciones-pago");
                if (response.IsSuccessStatusCode)
                {
                    var content = await response.Content.ReadAsStringAsync();
                    return Content(content, "application/json");
                }
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "Bridge no disponible para condiciones-pago, fallback a BD");
            }

            // Fallback: SELECT directo a BD
            try
            {
                using var db = new SqlConnection(_connectionString);
                // A null NumberOfDays is reported and sorted as 0, so those terms appear first
                // alongside zero-day terms, then by name.
                var rows = await db.QueryAsync<object>(@"
                    SELECT PaymentTermID as id,
                           PaymentTermName as nombre,
                           ISNULL(NumberOfDays, 0) as dias
                    FROM engPaymentTerm WITH(NOLOCK)
                    WHERE DeletedOn IS NULL
                    ORDER BY ISNULL(NumberOfDays, 0), PaymentTermName");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error consultando condiciones de pago");
                return Ok(Array.Empty<object>());
            }
        }

        /// <summary>
        /// The bridge is tried first with a 3s timeout. On any exception or non-success status the
        /// SQL query runs, and the bridge exception is discarded without logging.
        /// </summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("clientes")]
        public async Task<IActionResult> ClientesSDK()
        {
            // Intentar primero contra el Bridge SDK
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(3);
                var response = await client.GetAsync("sdk/clientes");
                if (response.IsSuccessStatusCode)
                {
                    var content = await response.Content.ReadAsStringAsync();
                    return Content(content, "application/json");
                }
            }
            catch (Exception) { /* Bridge inactivo o sin SDK → fallback a SQL directo */ }

            // Fallback: consulta directa a SQL
            try
            {
                using var db = new SqlConnection(_connectionString);
                var rows = await db.QueryAsync<object>(@"
                    SELECT c.BusinessEntityID as id, b.OfficialName as Nombre 
                    FROM orgCustomer c WITH(NOLOCK) 
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID 
                    WHERE c.DeletedOn IS NULL 
                    ORDER BY b.OfficialName");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Consulta póliza contable + transacciones por el documentId de la factura.
        /// Consulta SQL directa a accPoliza/accPolizaTransaccion (no pasa por el SDK Bridge).
        /// </summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("poliza/{documentId}")]
        public async Task<IActionResult> ObtenerPoliza(long documentId)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // If several undeleted entries share the DocumentID, the ORDER BY makes this
                // return the one with the highest PolizaID.
                var poliza = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT p.PolizaID, p.Reference, p.Tipo, p.Num, p.Fecha, p.Concepto,
                           p.EntityName, p.Ejercicio, p.Periodo, p.CreatedOn,
                           CASE WHEN p.SynchronizedOn IS NOT NULL THEN 1 ELSE 0 END AS Sincronizada,
                           p.SynchronizedOn
                    FROM accPoliza p WITH(NOLOCK)
                    WHERE p.DocumentID = @documentId AND p.DeletedOn IS NULL
                    ORDER BY p.PolizaID DESC",
                    new { documentId });

                // A document without an entry gets 200 with ok=false, not 404.
                if (poliza == null)
                    return Ok(new { ok = false, mensaje = "No existe póliza para este documento" });

                // The cast gives the pid parameter the type long instead of leaving it dynamic.
                var transacciones = await db.QueryAsync<dynamic>(@"
                    SELECT t.PolizaTransaccionID, t.NumCta, t.NombreCta, t.NumCtaAlias,
                           t.Concepto, t.Debe, t.Haber, t.Moneda, t.TipCamb,
                           t.AccountingCatalogID, t.Referencia
                    FROM accPolizaTransaccion t WITH(NOLOCK)
                    WHERE t.PolizaID = @pid
                    ORDER BY t.PolizaTransaccionID",
                    new { pid = (long)poliza.PolizaID });

                return Ok(new { ok = true, poliza, transacciones });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, error = ex.Message });
            }
        }
    }
}
