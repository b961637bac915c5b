/*
 * Sends invoice and accounting data to an external Bridge service over HTTP and reassigns an
 * invoice's customer in SQL Server through Dapper. The private helper posts a locally built
 * accounting entry to the Bridge. It stamps accPoliza.SynchronizedOn only when the reply carries
 * success true and a non-blank guid, and it logs its failures instead of throwing them.
 * ActualizarClienteFactura moves an admDocument to another customer, cascades that to receivables
 * and flow movements, clears the stamp fields and rebuilds the fiscal-data row in one transaction.
 * ReenviarFacturaSDAsync loads an incDocument, builds a Bridge record, sends it and turns the
 * outcome into a 200 or 400 reply.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Models;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    /// <summary>
    /// Ruta nueva: /api/facturas-sdk/*
    /// </summary>
    public partial class FacturasSDKController : ControllerBase
    {
        // ==========================================
        // SYNCHRONIZACIÓN CONTABLE CON BRIDGE
        // Inyecta la póliza generada localmente al Bridge Coi para que quede
        // registrada en la BD Contable del cliente. Solo se marca SynchronizedOn
        // cuando el Bridge confirma la inyección con un GUID.
        // ==========================================
        private async Task SynchronizeWithBridgeAsync(long polizaId, long id, dynamic doc, string concepto, string referencia, System.Collections.Generic.List<EnlaceComercialPro.Services.PolizaDefinitionEngine.PolizaLinea> lineas, int tipoPolizaId, string? correlationId)
        {
            // Everything, including a null or non-date doc.DateDocument failing the cast, falls
            // through to the outer catch, so the caller never sees an exception and the entry
            // stays unmarked.
            try
            {
                // The connection is created here but opened only on the success path, so a
                // rejected call never touches the database.
                using var conn = new SqlConnection(_connectionString);

                using var httpClient = _bridgeFactory.Create();

                // Each line sends one positive amount and its side travels in TipoMovto: a line
                // with Debe 0 and Haber 1160 gives Importe 1160. Every movement repeats the same
                // referencia and concepto, and the date goes out as yyyy-MM-dd.
                var polizaRequest = new
                {
                    FechaPoliza = ((DateTime)doc.DateDocument).ToString("yyyy-MM-dd"),
                    TipoPolizaID = tipoPolizaId,
                    Documento = "",
                    Concepto = concepto,
                    Movimientos = lineas.Select(l => new
                    {
                        Cuenta = l.Cuenta,
                        TipoMovto = l.TipoMovto,
                        Importe = l.Debe > 0 ? (double)l.Debe : (double)l.Haber,
                        Referencia = referencia,
                        Concepto = concepto
                    }).ToList<object>()
                };

                var content = new StringContent(
                    System.Text.Json.JsonSerializer.Serialize(polizaRequest),
                    System.Text.Encoding.UTF8,
                    "application/json"
                );

                // The relative path is resolved against whatever base address the factory-created
                // client carries.
                var response = await httpClient.PostAsync("api/contabilidad/crear-poliza", content);

                // The body is read whatever the status code is, because an error reply can still
                // explain the rejection.
                string body = await response.Content.ReadAsStringAsync();
                bool bridgeOk = false;
                string? bridgeGuid = null;
                string? bridgeError = null;
                // Parse failures are swallowed, so a non-JSON body simply leaves bridgeOk false
                // and the warning branch logs it.
                try
                {
                    using var json = JsonDocument.Parse(body);
                    // Only a JSON boolean true counts; a string "true" or a missing property falls
                    // to the error lookup.
                    if (json.RootElement.TryGetProperty("success", out var okEl) && okEl.ValueKind == JsonValueKind.True)
                    {
                        bridgeOk = true;
                        // If guid is present but not a string, GetString throws into the empty
                        // catch with bridgeOk already true and bridgeGuid still null, so the entry
                        // is still not marked.
                        if (json.RootElement.TryGetProperty("guid", out var gEl)) bridgeGuid = gEl.GetString();
                    }
                    else if (json.RootElement.TryGetProperty("error", out var eEl))
                    {
                        bridgeError = eEl.GetString();
                    }
                }
                catch { }

                // Solo marcar como sincronizada si el Bridge respondió OK Y dio un GUID.
                if (response.IsSuccessStatusCode && bridgeOk && !string.IsNullOrWhiteSpace(bridgeGuid))
                {
                    // GETDATE() takes the database server's clock, not the web server's.
                    await conn.OpenAsync();
                    await conn.ExecuteAsync(
                        "UPDATE accPoliza SET SynchronizedOn = GETDATE() WHERE PolizaID = @pid",
                        new { pid = polizaId });
                    _logger.LogInformation("[{Cid}] Doc {DocId}: Inyectada en Contabilidad (GUID={Guid})",
                        correlationId, id, bridgeGuid);
                }
                else
                {
                    _logger.LogWarning("[{Cid}] Doc {DocId}: Bridge rechazo inyeccion (HTTP {Status}, ok={Ok}, guid='{Guid}', error={Err}) — NO se marca SynchronizedOn",
                        correlationId, id, (int)response.StatusCode, bridgeOk, bridgeGuid, bridgeError);
                }
            }
            catch (Exception ex)
            {
                // Logged as pending: SynchronizedOn stays unset, which is the only trace that the
                // entry still has to reach the Bridge.
                _logger.LogWarning(ex, "[{Cid}] Doc {DocId}: Sincronización Bridge falló (pendiente)", correlationId, id);
                // No falla la operación completa si Bridge falla
            }
        }

        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpPost("actualizar-cliente-factura")]
        public async Task<IActionResult> ActualizarClienteFactura(long documentId, long? nuevoClienteId)
        {
            try
            {
                // The two lookups run on a closed connection, which Dapper opens and closes around
                // each query; the explicit open comes later for the transaction.
                using var conn = new SqlConnection(_connectionString);
                
                // 1. Obtener el documento
                var doc = await conn.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT ObligationId, PersonnelId, DocumentId, FolioNumber FROM admDocument WHERE DocumentId = @id", 
                    new { id = documentId });

                // A document without a receivable obligation is refused because the cascade below
                // is keyed on ObligationId.
                if (doc == null) return NotFound(new { error = "Factura no encontrada" });
                if (doc.ObligationId == null) return BadRequest(new { error = "La factura no tiene Obligación CxC asociada" });

                // A null nuevoClienteId keeps the current customer, so the call then only clears
                // the stamp and rebuilds the fiscal data from that customer's present record.
                long cliId = nuevoClienteId ?? doc.PersonnelId;
                
                // 2. Obtener datos del nuevo cliente
                var cli = await conn.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT RFC, DomFiscal, RAZON_SOCIAL, RazonSocial, POSTAL_CODE, CodigoPostal, USO_CFDI FROM admPersonnel WHERE PersonnelId = @id", 
                    new { id = cliId });
                    
                // Both checks run before any write, so a missing client leaves the invoice
                // untouched.
                if (cli == null) return BadRequest(new { error = "Nuevo cliente no encontrado" });

                // 3. Iniciar transacción
                await conn.OpenAsync();
                // BeginTransaction needs an open connection, hence the OpenAsync just before it.
                using var trans = conn.BeginTransaction();

                // Every statement below passes trans. Setting UUID to NULL and EsCancelado to 0
                // puts the document back in an unstamped state so it can be issued again.
                try
                {
                    // A. Actualizar Cabecera (admDocument)
                    await conn.ExecuteAsync(@"
                        UPDATE admDocument 
                        SET PersonnelId = @cliId,
                            CompanyReceiverId = @cid,
                            UUID = NULL,
                            EsCancelado = 0
                        WHERE DocumentId = @id", new { cliId, cid = cliId, id = documentId }, trans);

                    // B. Cascada: Obligación CxC y Movimientos de Flujo (facCtrlFlujoMovtos)
                    await conn.ExecuteAsync(@"
                        UPDATE cuentasXCobrar 
                        SET PersonnelId = @cliId, CompanyReceiverId = @cliId 
                        WHERE ObligationId = @oid;

                        UPDATE facCtrlFlujoMovtos 
                        SET PersonnelId = @cliId, CompanyReceiverId = @cliId 
                        WHERE ObligationId = @oid;", 
                        new { cliId, oid = doc.ObligationId }, trans);

                    // C. Cascada: Cabecera de Datos Fiscales (admDocValData)
                    // Borramos el anterior registro de datos fiscales asociado a este documento
                    await conn.ExecuteAsync(
                        "DELETE FROM admDocValData WHERE DOCUMENT_ID = @id", 
                        new { id = documentId }, trans);
                        
                    // The row is inserted again after the delete, so there is at most one per
                    // document. Name and postal code prefer the upper-case columns and fall back
                    // to the alternate ones when those are null; razon social fills both name
                    // fields.
                    await conn.ExecuteAsync(@"
                        INSERT INTO admDocValData (
                            DocValDataId, DATA_GROUP_CODE, DOCUMENT_ID, DOCUMENT_CODE, DOCUMENT_TYPE_ID,
                            RFC_CUST, RAZON_SOCIAL_CUST, BUSINESS_NAME_CUST, ADDRESS_CUST,
                            POSTAL_CODE_CUST, TAX_REGIME, CFDI_USAGE
                        )
                        VALUES (
                            NEWID(), 'FacturacionCDFI', @documentId, @folio, 51, @rfc, @rsoc, @bsoc, @addr, @cp, '601', @usocfdi
                        )", new { 
                            documentId, 
                            folio = doc.FolioNumber,
                            rfc = (string?)cli.RFC,
                            rsoc = (string?)cli.RAZON_SOCIAL ?? (string?)cli.RazonSocial,
                            bsoc = (string?)cli.RAZON_SOCIAL ?? (string?)cli.RazonSocial,
                            addr = (string?)cli.DomFiscal,
                            cp = (string?)cli.POSTAL_CODE ?? (string?)cli.CodigoPostal,
                            usocfdi = (string?)cli.USO_CFDI
                        }, trans);

                    // Nothing is visible to other readers until this commit, so a failure at any
                    // step leaves header, cascade and fiscal row unchanged.
                    await trans.CommitAsync();
                    return Ok(new { success = true, message = "Cliente actualizado y listo para reemisión" });
                }
                catch (Exception exTrans)
                {
                    // The rollback undoes the delete and the updates, and the database error text
                    // goes back to the client.
                    await trans.RollbackAsync();
                    _logger.LogError(exTrans, "Error en transacción de actualización");
                    return StatusCode(500, new { error = "Error al actualizar: " + exTrans.Message });
                }
            }
            catch (Exception ex)
            {
                // Reached for failures before the transaction, such as the lookup queries or the
                // connection itself.
                _logger.LogError(ex, "Error al actualizar cliente en factura");
                return StatusCode(500, new { error = ex.Message });
            }
        }

        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpGet("reenviar-factura/{documentId}")]
        public async Task<IActionResult> ReenviarFacturaSDAsync(long documentId)
        {
            try
            {
                // The returned scope is disposed at method exit, so the caller tag covers every
                // log line and query in this request.
                using var _ = ConnectionDetails.SetCallerApp("FacturasSDK.reenviar");
                _logger.LogInformation("[{Cid}] Iniciando reenvío de factura {DocId} con configuración SD", 
                    ConnectionDetails.CorrelationId, documentId);

                // Only Folio from this row is used afterwards, to confirm existence and for the
                // success message; the Bridge payload comes from the builder below.
                using var conn = new SqlConnection(_connectionString);
                
                // 1. Obtener detalles del documento con todos los campos SD y campos adicionales
                var doc = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT 
                        DocumentId, Folio, CuenRecep,
                        RfcEmisorSD, NombreEmisorSD, RfcLugarExpSD, RfcReceptorLocal, NombreReceptorLocal,
                        CfdiSatUsage, RegimenFiscalSatReceptor, GlobalPeriodicity, GlobalMonth,
                        CP, AccountNumber as CtaMayor, PointOfSale as Caja, FromWarehouse as Sucursal,
                        EsGlobal, FPago as FormaPago, MPago as MetodoPago, UsoCFDI, TipoCambio, TipoComprobante,
                        Referencia, Concepto as Observaciones, TotalOp as Subtotal, TotalImp as Impuestos, TotalNeto as Total
                    FROM incDocument 
                    WHERE DocumentId = @id", new { id = documentId });

                if (doc == null)
                {
                    _logger.LogWarning("[{Cid}] Documento {DocId} no encontrado", ConnectionDetails.CorrelationId, documentId);
                    return NotFound(new { error = "Documento no encontrado" });
                }

                _logger.LogInformation("[{Cid}] Documento {DocId} encontrado: {Folio}", 
                    ConnectionDetails.CorrelationId, documentId, (object)doc.Folio);

                // Usar smart fallback para construir registro Bridge
                var registro = await AdminBasicoController.BuildBridgeRegistroWithFallbackAsync(conn, "incDocument", documentId);

                // A record without IdDocumentoSaci is treated as unusable, and the action returns
                // 500 without calling the Bridge.
                if (registro == null || !registro.ContainsKey("IdDocumentoSaci"))
                {
                    _logger.LogError("[{Cid}] No se pudo construir registro válido para documento {DocId}", 
                        ConnectionDetails.CorrelationId, documentId);
                    return StatusCode(500, new { error = "No se pudo construir el registro para el Bridge" });
                }

                // Enviar directamente al Bridge vía HttpClient
                _logger.LogInformation("[{Cid}] Enviando a Bridge: {Folio}", ConnectionDetails.CorrelationId, registro["Folio"]);

                // The returned success flag picks the HTTP status and message is passed to the
                // client either way.
                var result = await SendInvoiceToBridgeAsync(registro);

                _logger.LogInformation("[{Cid}] Respuesta del Bridge para {DocId}: {Message}", 
                    ConnectionDetails.CorrelationId, documentId, result.message);

                if (result.success)
                {
                    _logger.LogInformation("[{Cid}] Factura {DocId} reenviada exitosamente", 
                        ConnectionDetails.CorrelationId, documentId);
                    return Ok(new { success = true, message = $"Factura {doc.Folio} reenviada exitosamente" });
                }
                else
                {
                    _logger.LogWarning("[{Cid}] Factura {DocId} rechazada por el Bridge: {Message}", 
                        ConnectionDetails.CorrelationId, documentId, result.message);
                    // A Bridge rejection is reported as 400 with its message, while thrown
                    // exceptions become 500 below.
                    return BadRequest(new { success = false, error = result.message });
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[{Cid}] Error al reenviar factura {DocId}", ConnectionDetails.CorrelationId, documentId);
                return StatusCode(500, new { error = ex.Message });
            }
        }
    }
}
