/*
 * Exposes HTTP endpoints over electronic-invoice documents held in the ERP SDK: reading headers
 * and line items, stamping through the PAC, cancelling, printing the SDK report as PDF, generating
 * accounting policies, and creating payment and carrier documents from SDK templates. Most actions
 * open their own connection through IaConnector and wrap it in an IaDocumentosConnector, so
 * requests share only the _pac and _svcSdk members and the EmpresaContext, EnlaceSdkConfig,
 * ChilkatInvoker and IaProxyClient singletons. Stamping keeps a fixed order: read from the SDK,
 * stamp with the PAC, write the stamp fields back, save so the SDK builds its CFDi records, then
 * post-process. MapReceptor and MapConcepto turn SDK DTOs into PAC DTOs, filling defaults for
 * missing values.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using EnlaceDistribucion.Connectors;
using EnlaceDistribucion.Configuration;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers;

[Route("api/facturas-sdk")]
[ApiController]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[RequiresModule("MOD_FACTURAS_SDK", new[] { "MOD_SDK_ERP", "MOD_COMERCIAL" })]
public partial class FacturasSDKController : ControllerBase
{
    // ════════════════════════════════════════════════════════
    // POST /api/facturas-sdk/timbrar/{id}
    //
    // Orden de operaciones (el SDK es source of truth):
    //   1. Descargar encabezado + partidas del SDK
    //   2. Timbrar con Facturama
    //   3. Setear campos electTranPtr via updatefielddocdb
    //   4. docsave() via proxy — SDK genera CFDi.R_ElectroDO
    //   5. Tomar IDCFDi generado → INSERT en CFDiRelacionados
    //   6. PAC guarda UUID contra IDCFDi
    //   7. imprimirReporte(311) → PDF del SDK
    // ════════════════════════════════════════════════════════
    [HttpPost("timbrar/{id:int}")]
    [RequiresModule("MOD_COMERCIAL","MOD_FACTURAS_SDK","MOD_SDK_ERP")]
    public async Task<IActionResult> Timbrar(long id)
    {
        // BeginOperation returns a disposable scope, and the using declaration keeps it open until
        // Timbrar returns on any path, including the early error returns.
        using var log = EmpresaContext.Log.BeginOperation("FacturasSDK.Timbrar");

        // This open connection backs every SDK read and write in this action through the
        // IaDocumentosConnector built from it.
        var con = await IaConnector.GetOpenConnectionAsync();
        var sdk = new IaDocumentosConnector(con);

        // 1 — Descargar del SDK
        DFDocDTO doc;
        List<DFDocPartDTO> partidas;
        // Both reads share one try, so a failure in either returns 502 with the SDK error before
        // anything is sent to the PAC.
        try
        {
            doc      = await sdk.GetEncabezadoAsync(id);
            partidas = await sdk.GetPartidasAsync(id);
        }
        catch (IaSdkException ex)
        {
            return StatusCode(502, new { error = $"Lectura SDK: {ex.Message}", sdkError = ex.SdkError });
        }

        // Cancel status values 1 and 3 are treated as cancelled, and such a document is refused
        // before stamping.
        if (doc.CancelStatus is 1 or 3)
            return BadRequest(new { error = $"Documento {doc.Folio} ya cancelado." });
        // A UUID longer than six characters marks the document as already stamped. The call then
        // answers 200 with the existing UUID instead of stamping twice. A null, empty or short
        // UUID falls through to stamping.
        if (doc.UUID is { Length: > 6 })
            return Ok(new { error = "Documento ya timbrado", uuid = doc.UUID, folio = doc.Folio });

        // 2 — Timbrar Facturama
        dynamic timbreResult;
        try
        {
            // Null header values fall back to defaults: DocumentType to "Factura", folio to the
            // route id, series to empty, currency to "MXN" and exchange rate to 1. Only a DocType
            // of 11200 sends a related-CFDI block, with CfdiRelacionado or an empty UUID.
            // timbreResult is dynamic, so the member names read from it below bind at run time,
            // and a missing member fails there rather than at compile time.
            timbreResult = await _pac.TimbrarAsync(
                tipoDocumento: doc.DocumentType ?? "Factura",
                folio:         doc.Folio?.ToString() ?? id.ToString(),
                serie:         doc.Serie ?? "",
                moneda:        doc.CurrencyCode ?? "MXN",
                tipoCambio:    doc.ExchangeRate ?? 1,
                lugarExpedicion: doc.TaxZipCodeIssued,
                formaPago:     doc.PaymentMethSAT,
                metodoPago:    doc.PayTypeSAT,
                receptor:      MapReceptor(doc),
                partidas:      partidas.Select(MapConcepto).ToList(),
                cfdiRelacionados: doc.DocType == 11200
                    ? new { TipoRelacion = "04", UUID = doc.CfdiRelacionado ?? "" }
                    : null,
                observaciones: doc.Comments);
        }
        catch (PacTimbradoException ex)
        {
            // Nothing has been written to the SDK yet, so this 502 leaves the document exactly as
            // it was read.
            EmpresaContext.Log.Error($"PAC error doc={id}", ex);
            return StatusCode(502, new { error = $"PAC: {ex.Message}", codigo = ex.Codigo, detalles = ex.Detalles });
        }

        // 3 — Setear campos electTranPtr en el SDK (Propiedad 5 del protocolo)
        var campos = new Dictionary<string, string>
        {
            [DFDocConnector.Fields.Estatus]        = "2",               // Timbrado
            [DFDocConnector.Fields.FacturaElect]   = "1",               // IsElecTransfer = true
            [DFDocConnector.Fields.SaveKey]         = timbreResult.NoCertificadoSAT,
            [DFDocConnector.Fields.CFDUUID]         = timbreResult.UUID,
            [DFDocConnector.Fields.CadenaSATSello]  = timbreResult.CadenaOriginalSAT,
        };
        // document64 and file64 are optional in the PAC result, and a null one leaves its SDK
        // field out of the bulk update. When the Chilkat configuration is active, the base64
        // passes through ResizeBase64 before storage. Otherwise it is stored as received.
        if (timbreResult.document64 != null)
        {
            campos[DFDocConnector.Fields.DocumentRef] = EnlaceSdkConfig.Current.Chilkat.IsActive
                ? await ChilkatInvoker.Current.ResizeBase64(timbreResult.document64)
                : timbreResult.document64;
        }
        // The signed file follows the same rule as document64 and goes into SignedDocumentRef.
        if (timbreResult.file64 != null)
        {
            campos[DFDocConnector.Fields.SignedDocumentRef] = EnlaceSdkConfig.Current.Chilkat.IsActive
                ? await ChilkatInvoker.Current.ResizeBase64(timbreResult.file64)
                : timbreResult.file64;
        }

        // The boolean result is only logged. A false result does not stop the docsave that
        // follows.
        var fieldsOk = await sdk.SetCamposBulkAsync(id, campos);
        EmpresaContext.Log.Info($"SDK fieldsSet={fieldsOk} doc={id}");

        // 4 — docsave(): el SDK genera CFDi.R_ElectroDO con el XML real
        await sdk.DocSaveAsync(id, "official");

        // 5 — Obtener el IDCFDi que el SDK acaba de generar
        var idCFDi = await _svcSdk.ObtenerIDCFDiDelSDK(id);
        // A non-positive IDCFDi is only logged. The flow continues, and the same value is passed
        // to the batch step below.
        if (idCFDi <= 0)
        {
            EmpresaContext.Log.Info(
                $"AVISO: IDCFDi no encontrado para doc={id}. " +
                $"Tablas CFDi pueden no estar disponibles en esta instalación SDK.");
        }

        // 6 — Batch: CFDiRelacionados + PAC PT + UUID
        try
        {
            // This step runs after docsave, when the PAC stamp and the SDK CFDi records already
            // exist. Its errors are therefore logged and swallowed, and the caller still gets a
            // successful response. serie is passed as read, possibly null, unlike the PAC call
            // above which substitutes an empty string. pacEnlace falls back to "FacturamaSDK" when
            // the PAC returns no TransactionID.
            await _svcSdk.BatchPostTimbradoAsync(
                idCFDi:          idCFDi,
                docId:           id,
                uuid:            timbreResult.UUID,
                folio:           doc.Folio?.ToString() ?? id.ToString(),
                serie:           doc.Serie,
                pacEnlace:       timbreResult.TransactionID ?? "FacturamaSDK",
                fechaTimbrado:   timbreResult.SATCertAuthorizationDateTime,
                digitalStamp:    timbreResult.StampSignature,
                satCert:         timbreResult.NoCertificadoSAT,
                cadenaSAT:       timbreResult.CadenaOriginalSAT,
                observaciones:   doc.Comments,
                cfdiRelacionado: doc.DocType == 11200 ? doc.CfdiRelacionado : null);
        }
        catch (Exception ex)
        {
            EmpresaContext.Log.Error($"BatchPostTimbrado doc={id}", ex);
            // No abortar: el SDK ya generó el CFDi, esto es best-effort para MC_DocumentosDigitales
        }

        // 7 — PDF del SDK (ReportType=311 = factura electrónica nativa)
        byte[]? pdf = null;
        // A PDF failure is logged and pdf stays null. The response is still ok, and the client can
        // fetch the PDF later through pdfUrl, which points at GetPdf.
        try { pdf = await sdk.ImprimirReporteAsync(id, 311, "B:"); }
        catch (Exception ex) { EmpresaContext.Log.Error($"PDF SDK doc={id}", ex); }

        EmpresaContext.Log.Info(
            $"SDK timbrado OK doc={id} UUID={timbreResult.UUID} idCFDi={idCFDi} pdf={pdf?.Length ?? 0}");

        // pdf carries the report inline as base64 when printing succeeded. pdfUrl is always
        // present, so the client has a way to retry the download.
        return Ok(new
        {
            ok     = true,
            uuid   = timbreResult.UUID,
            folio  = doc.Folio,
            serie  = doc.Serie,
            docId  = id,
            idCFDi,
            fuente = "SDK",
            pdfUrl = $"/api/facturas-sdk/pdf/{id}",
            pdf    = pdf != null ? Convert.ToBase64String(pdf) : null,
        });
    }

    // ════════════════════════════════════════════════════════
    // GET /api/facturas-sdk/pdf/{id}
    // Obtiene el PDF generado por el SDK (ReportType=311)
    // ════════════════════════════════════════════════════════
    [HttpGet("pdf/{id:int}")]
    public async Task<IActionResult> GetPdf(long id, [FromQuery] int reportType = 311)
    {
        // GetPdf prints report 311 by default, and callers may request another report type through
        // the reportType query value.
        var con = await IaConnector.GetOpenConnectionAsync();
        var sdk = new IaDocumentosConnector(con);

        var pdf = await sdk.ImprimirReporteAsync(id, reportType, "B:");
        // The pattern pdf?.Length is null or 0 covers both a null array and an empty one, and both
        // give 404.
        if (pdf?.Length is null or 0) return NotFound("No hay PDF para este documento");

        return File(pdf, "application/pdf", $"factura_{id}.pdf");
    }

    // ════════════════════════════════════════════════════════
    // POST /api/facturas-sdk/cancelar/{id}
    // Cancelación con SDK callback obligatorio
    // ════════════════════════════════════════════════════════
    [HttpPost("cancelar/{id:int}")]
    [RequiresModule("MOD_COMERCIAL","MOD_FACTURAS_SDK","MOD_SDK_ERP")]
    public async Task<IActionResult> Cancelar(long id, [FromQuery] string motivo = "02")
    {
        // motivo defaults to "02" and is passed unchanged to the PAC cancellation.
        var con  = await IaConnector.GetOpenConnectionAsync();
        var sdk  = new IaDocumentosConnector(con);

        DFDocDTO doc;
        string uuid;
        try
        {
            // A document whose UUID is null stops here, before anything reaches the PAC.
            doc  = await sdk.GetEncabezadoAsync(id);
            uuid = doc.UUID ?? throw new InvalidOperationException("Documento sin UUID timbrado");
        }
        catch (IaSdkException ex)
        {
            return StatusCode(502, new { error = $"SDK: {ex.Message}" });
        }

        // 1 — Cancelar ante el PAC
        try { await _pac.CancelarAsync(uuid, doc.PACCrReference, motivo); }
        catch (PacTimbradoException ex)
        {
            // A PAC rejection returns 502 before the SDK is touched, so the document stays active
            // in both systems.
            return StatusCode(502, new { error = $"PAC: {ex.Message}" });
        }

        // 2 — Anular en el SDK (obligatorio para que re-facturar funcione)
        try
        {
            // The SDK annulment runs only after the PAC has confirmed the cancellation. A false
            // return is logged for manual review, and the call still answers ok.
            var anulado = await sdk.AnularDocumentoAsync(id);
            EmpresaContext.Log.Info(anulado
                ? $"SDK Anular OK doc={id}"
                : $"SDK Anular retornó false doc={id} — revisar manualmente");
        }
        catch (Exception ex)
        {
            // El callback falló pero el PAC ya canceló — registrar para revisión manual
            EmpresaContext.Log.Error($"SDK Anular falló doc={id} (PAC ya canceló, revisar)", ex);
            // At this point the PAC has cancelled but the SDK has not. The 500 response carries
            // the UUID and a manual-review instruction, so the caller can reconcile the two
            // systems by hand.
            return StatusCode(500, new
            {
                error   = $"Cancelado ante PAC pero falló el callback SDK: {ex.Message}",
                uuid,
                accion  = "Revisar manualmente en el SDK Windows"
            });
        }

        EmpresaContext.Log.Info($"CFDi cancelado+SDK OK doc={doc.Folio} uuid={uuid}");
        return Ok(new { ok = true });
    }

    // ════════════════════════════════════════════════════════
    // POST /api/facturas-sdk/poliza/generar/{id}
    // Genera póliza contable para una factura del SDK
    // Usa motor unificado: si la factura fue importada, usa prefijo FASDK
    // ════════════════════════════════════════════════════════
    [HttpPost("poliza/generar/{id:int}")]
    [RequiresModule("MOD_FACTURAS_SDK","MOD_CONTABILIDAD","MOD_SDK_ERP")]
    public async Task<IActionResult> GenerarPoliza(long id)
    {
        // The correlation id comes from HttpContext.Items when present, otherwise from a new GUID.
        // It prefixes the log lines and is passed to GenerarPolizaSdkAsync.
        var correlationId = HttpContext.Items["CorrelationId"]?.ToString() ?? Guid.NewGuid().ToString();
        EmpresaContext.Log.Info($"[poliza-sdk {correlationId}] INICIO doc={id}");

        var con = await IaConnector.GetOpenConnectionAsync();
        var sdk = new IaDocumentosConnector(con);

        DFDocDTO doc;
        List<DFDocPartDTO> partidas;
        try
        {
            doc      = await sdk.GetEncabezadoAsync(id);
            partidas = await sdk.GetPartidasAsync(id);
        }
        catch (IaSdkException ex)
        {
            return StatusCode(502, new { error = ex.Message });
        }

        // This check is the inverse of the one in Timbrar: a policy needs a UUID longer than six
        // characters, meaning the invoice was stamped.
        if (doc.UUID is not { Length: > 6 })
            return BadRequest(new { error = $"Factura {doc.Folio} sin timbrar. Primero timbra." });

        // Cargar PolizaDefinitionMeta y verificar idempotencia por IDCFDi
        EnlaceComercialPro.Services.PolizaDefinitionEngine.PolizaDefinitionMeta defMeta;
        // This separate SqlConnection targets the company database. It throws when no company is
        // resolved for the request, and it is disposed at the end of the block, before the policy
        // is generated.
        using (var conSync = new SqlConnection((EmpresaContext.Current?.EmpresaConnectionString ?? throw new InvalidOperationException("Empresa no resuelta."))))
        {
            await conSync.OpenAsync();
            // Seeding runs before GetMetaAsync so that the "Factura_Venta" definition exists when
            // its metadata is read.
            await EnlaceComercialPro.Services.PolizaDefinitionEngine.PolizaDefinitionEngine.EnsureSeededAsync(conSync);
            defMeta = await EnlaceComercialPro.Services.PolizaDefinitionEngine.PolizaDefinitionEngine.GetMetaAsync(
                conSync, "Factura_Venta");

            var idCFDi = await _svcSdk.ObtenerIDCFDiDelSDK(id);
            // This is the idempotency check. Any row in PolizasFactura with this IDCFDi makes the
            // call return 200 with yaExistia set, without generating a second policy.
            var yaExiste = await conSync.QueryFirstOrDefaultAsync<int>(
                "SELECT COUNT(*) FROM dbo.PolizasFactura WHERE IDCFDi=@D",
                new { D = idCFDi });
            if (yaExiste > 0)
                return Ok(new { ok = true, yaExistia = true, mensaje = "Ya tiene póliza" });
        }

        try
        {
            // defMeta, loaded with the company connection above, is passed along with the
            // correlation id so the generator uses the same definition that was checked.
            var polizaId = await GenerarPolizaSdkAsync(id, correlationId, defMeta);
            return Ok(new { ok = true, polizaId, folio = doc.Folio });
        }
        catch (InvalidOperationException ex)
        {
            // Only an InvalidOperationException whose message contains "no existe null" becomes a
            // 503 for an incomplete accounting catalog. Every other one is rethrown with throw;,
            // which keeps the original stack trace.
            if (ex.Message.Contains("no existe null"))
                return StatusCode(503, new { error = $"Catálogo contable incompleto: {ex.Message}" });
            throw;
        }
    }

    // ════════════════════════════════════════════════════════
    // ÚTILES
    // ════════════════════════════════════════════════════════
    [HttpGet("diagnostico")]
    [RequiresModule("MOD_COMERCIAL","MOD_FACTURAS_SDK","MOD_SDK_ERP")]
    public async Task<IActionResult> Diagnostico()
    {
        // The diagnostic result is returned to the caller as-is.
        var r = await _svcSdk.DiagnosticarAsync();
        return Ok(r);
    }

    [HttpGet("sdk/documentos")]
    [RequiresModule("MOD_COMERCIAL","MOD_FACTURAS_SDK","MOD_SDK_ERP")]
    public async Task<IActionResult> LeerDocumentos()
    {
        try
        {
            var con  = await IaConnector.GetOpenConnectionAsync();
            var sdk  = new IaDocumentosConnector(con);
            // The filter string selects SDK documents of the Factura type, sorted ascending by
            // DocNumber.
            var docs = await sdk.LeerDocumentosAsync($"DocType:{DFDocConnector.DocType.Factura}",
                           sortSpec: "SortAsc=DocNumber");
            return Ok(docs);
        }
        catch (IaSdkException ex)
        {
            return StatusCode(502, new { error = ex.Message, sdkError = ex.SdkError });
        }
    }

    [HttpGet("sdk/documentos/{id:int}")]
    [RequiresModule("MOD_COMERCIAL","MOD_FACTURAS_SDK","MOD_SDK_ERP")]
    public async Task<IActionResult> GetDocumentoSDK(long id)
    {
        try
        {
            var con  = await IaConnector.GetOpenConnectionAsync();
            var sdk  = new IaDocumentosConnector(con);
            var doc  = await sdk.GetEncabezadoAsync(id);
            var part = await sdk.GetPartidasAsync(id);
            return Ok(new { encabezado = doc, partidas = part });
        }
        catch (IaSdkException ex)
        {
            // Unlike the other SDK reads in this class, which return 502, an SDK error here
            // becomes 404.
            return NotFound(new { error = ex.Message, sdkError = ex.SdkError });
        }
    }

    // ════════════════════════════════════════════════════════
    // MAPEO: DFDocDTO + DFDocPartDTO → PAC DTOs
    // Los campos de la BD no se mapean — solo del SDK
    // ════════════════════════════════════════════════════════
    private static PacReceptorDto MapReceptor(DFDocDTO d) => new()
    {
        Rfc             = d.TaxID  ?? "XAXX010101000",
        Nombre          = d.CompanyName ?? "PÚBLICO EN GENERAL",
        DomicilioFiscal = d.Branch ?? "",
        RegimenFiscal   = d.TaxSystemSAT ?? "616",
        UsoCFDI         = d.UsageSAT ?? "G03",
    };

    // Like MapReceptor above, each null value gets a fixed default so the PAC always receives a
    // complete concept. Quantity defaults to 1, unit price to 0 and text fields to empty.
    // Descuento takes Descuento, then DiscountPerc, then 0.
    private static PacConceptoDto MapConcepto(DFDocPartDTO p) => new()
    {
        ClaveProdServ  = p.ClaveProdServ  ?? "01010101",
        NoIdentificacion = p.ProductKey   ?? "",
        Cantidad       = p.Quantity ?? 1,
        ClaveUnidad    = p.ClaveUnidad    ?? "H87",
        Unidad         = p.Unit          ?? "",
        Descripcion    = p.Description   ?? "",
        ValorUnitario  = p.UnitPrice     ?? 0,
        Descuento      = p.Descuento     ?? p.DiscountPerc ?? 0,
        ObjetoImp      = p.ObjetoImpuesto ?? "02",
    };

    // ════════════════════════════════════════════════════════
    // POST /api/facturas-sdk/cobrar
    // Cobrar múltiples facturas usando plantilla ia18P26 via SDK
    // imin=1 → primer registro de la plantilla
    // ════════════════════════════════════════════════════════
    [HttpPost("cobrar")]
    [RequiresModule("MOD_FACTURAS_SDK", "MOD_CXC")]
    public async Task<IActionResult> Cobrar([FromBody] CobrarSDKDto dto)
    {
        // A null or empty list is rejected with 400 before the logging scope opens or any
        // connection is made.
        if (dto.IdFacturas == null || !dto.IdFacturas.Any())
            return BadRequest(new { error = "Se requiere al menos una factura" });

        using var log = EmpresaContext.Log.BeginOperation("FacturasSDK.Cobrar");

        try
        {
            var con = await IaConnector.GetOpenConnectionAsync();
            var sdk = new IaDocumentosConnector(con);

            var resultados = new List<object>();
            var procesadas = 0;

            // Distinct keeps the same invoice from getting two payment documents in one call, but
            // total below counts the raw list. For example, [5, 5, 7] gives two iterations and
            // total = 3.
            foreach (var idDoc in dto.IdFacturas.Distinct())
            {
                // Each invoice has its own try, so a failure becomes an error entry in resultados
                // and the loop moves on to the next id.
                try
                {
                    // 1. Insertar doc nuevo desde plantilla ia18P26
                    var proxy = IaProxyClient.Current;
                    // A new document is created from template "ia18P26" with the invoice id as its
                    // source. The returned id is nullable.
                    var idCopia = await proxy.InsertarDesdeAsync(idDoc, "ia18P26");
                    
                    // A null or non-positive id means no payment document was created, so this
                    // invoice is recorded as failed and skipped.
                    if (idCopia == null || idCopia <= 0)
                    {
                        resultados.Add(new { idFactura = idDoc, error = "No se creó documento de cobro" });
                        continue;
                    }

                    // 2. Leer el doc nuevo (el proxy creó el encabezado)
                    var dfDocs = new DFDocConnector(con);
                    // The header is read before the edit to check the type, and read again after
                    // the save so the folio and uuid returned below come from the saved document.
                    var docNuevo = await dfDocs.GetEncabezadoAsync(idCopia.Value);

                    // 3. Validar que es de tipo 71805 (Comprobante de Pago)
                    if (docNuevo.DocType != DFDocConnector.DocType.ComprobantePago)
                    {
                        // A copy whose type is not ComprobantePago is reported and not edited or
                        // saved.
                        resultados.Add(new { idFactura = idDoc, error = $"Tipo incorrecto: {docNuevo.DocType}, se esperaba 71805" });
                        continue;
                    }

                    // 4. Setear campos usando Editar (no SetCampos - evita overwrite del tipo)
                    var fields = new Dictionary<string, string>
                    {
                        ["PaymentAmount"] = "CLEAR",
                        ["PaymentAmount"] = dto.MontoPago.ToString("F2"),
                        ["PaymentBankAccount"] = dto.CuentaBancaria?.ToString() ?? "1",
                    };
                    // In the dictionary initializer the second "PaymentAmount" assignment replaces
                    // the first, so the value sent is MontoPago with two decimals, e.g. 1234.5
                    // becomes "1234.50". A null CuentaBancaria sends "1".
                    await proxy.EditarAsync(idCopia.Value, fields, StopOnError: 1);

                    // 5. Guardar — el SDK genera CFDi.R_CToDO con SAT
                    var guardado = await proxy.DocSaveAsync(idCopia.Value);
                    // The header is read again after the save because folio, logical folio and
                    // CFDUUID are only filled in once the SDK has saved the document.
                    docNuevo = await dfDocs.GetEncabezadoAsync(idCopia.Value);

                    resultados.Add(new
                    {
                        idFactura = idDoc,
                        idDocumento = idCopia,
                        folioPortafacturas = docNuevo.Folio,
                        folioLogico = docNuevo.CFDILogicalFolio,
                        uuid = docNuevo.CFDUUID,
                        monto = dto.MontoPago,
                        exito = guardado
                    });
                    // procesadas counts every invoice that reached the save, whatever value
                    // guardado returned.
                    procesadas++;
                }
                catch (Exception ex)
                {
                    resultados.Add(new { idFactura = idDoc, error = ex.Message });
                }
            }

            // total here is the count before Distinct, matching the total in the response.
            EmpresaContext.Log.Info($"FacturasSDK.Cobrar OK procesadas={procesadas} total={dto.IdFacturas.Count}");
            return Ok(new
            {
                ok = true,
                procesadas,
                total = dto.IdFacturas.Count,
                resultados
            });
        }
        catch (Exception ex)
        {
            // The outer catch covers failures outside the per-invoice loop, such as opening the
            // connection.
            EmpresaContext.Log.Error("FacturasSDK.Cobrar error", ex);
            return StatusCode(500, new { error = ex.Message });
        }
    }

    // ════════════════════════════════════════════════════════
    // POST /api/facturas-sdk/cartas
    // Generar carta porte desde plantilla ia26P26 via SDK
    // imin=1 → primer registro de la plantilla
    // ════════════════════════════════════════════════════════
    [HttpPost("cartas")]
    [RequiresModule("MOD_FACTURAS_SDK")]
    public async Task<IActionResult> Cartas([FromBody] CartasSDKDto dto)
    {
        using var log = EmpresaContext.Log.BeginOperation("FacturasSDK.Cartas");

        try
        {
            var con = await IaConnector.GetOpenConnectionAsync();
            var sdk = new IaDocumentosConnector(con);

            var proxy = IaProxyClient.Current;
            // A source id of 0 builds the carrier document from template "ia26P26" alone.
            var idCarta = await proxy.InsertarDesdeAsync(0, "ia26P26"); // DocID=0 usa plantilla

            // With no document created there is nothing to edit, so the call stops with 400.
            if (idCarta == null || idCarta <= 0)
                return BadRequest(new { error = "No se creó documento de carta" });

            // Setear campos de carta porte
            var fields = new Dictionary<string, string>
            {
                ["TransportTypeSAT"] = dto.TipoTransporte ?? "1", // Federal
                ["Distancia"] = dto.DistanciaKm?.ToString("F2") ?? "",
                ["UnidadKm"] = "KMT", // km
                ["Permisos"] = "SCT",
                ["NumeroPermiso"] = dto.NumeroPermiso ?? "",
                ["Peso"] = dto.PesoKg?.ToString("F2") ?? "",
                ["UnidadPeso"] = "KGM", // kg
                ["CvePeatje"] = dto.CvePeatje ?? "",
            };
            // Null inputs are sent as defaults: transport type "1", and empty strings for
            // distance, weight, permit number and toll key. Units and permit type are fixed
            // values. StopOnError 1 is passed to the proxy edit.
            await proxy.EditarAsync(idCarta.Value, fields, StopOnError: 1);

            // DocSave — genera XML carta porte via SDK
            var guardado = await proxy.DocSaveAsync(idCarta.Value);

            var dfDocs = new DFDocConnector(con);
            // The header is read after the save so that folio and CFDUUID reflect the saved
            // document.
            var doc = await dfDocs.GetEncabezadoAsync(idCarta.Value);

            EmpresaContext.Log.Info($"FacturasSDK.Cartas OK docId={idCarta.Value} folio={doc.Folio}");
            return Ok(new
            {
                ok = true,
                idDocumento = idCarta,
                folio = doc.Folio,
                uuid = doc.CFDUUID,
                exito = guardado
            });
        }
        catch (Exception ex)
        {
            EmpresaContext.Log.Error("FacturasSDK.Cartas error", ex);
            return StatusCode(500, new { error = ex.Message });
        }
    }

    // ════════════════════════════════════════════════════════
    // POST /api/facturas-sdk/timbrar-nomina/{id}
    // Timbrar nómina (CFDI tipo N) por el SDK
    // ════════════════════════════════════════════════════════
    [HttpPost("timbrar-nomina/{id:int}")]
    [RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP")]
    public async Task<IActionResult> TimbrarNomina(long id)
    {
        // This follows Timbrar's stamp, write-back and save order, with differences: one try maps
        // every failure to 500, DocumentType defaults to "CFDI", and there is no related-CFDI
        // block, resize step, post-stamping batch or PDF.
        using var log = EmpresaContext.Log.BeginOperation("FacturasSDK.TimbrarNomina");

        try
        {
            var con = await IaConnector.GetOpenConnectionAsync();
            var sdk = new IaDocumentosConnector(con);

            var doc = await sdk.GetEncabezadoAsync(id);
            var partidas = await sdk.GetPartidasAsync(id);

            if (doc.CancelStatus is 1 or 3)
                return BadRequest(new { error = "Documento ya cancelado" });

            if (doc.UUID is { Length: > 6 })
                return Ok(new { error = "Documento ya timbrado", uuid = doc.UUID, folio = doc.Folio });

            // El documento para nómina tendrá tipo diferente

            var timbreResult = await _pac.TimbrarAsync(
                tipoDocumento: doc.DocumentType ?? "CFDI",
                folio: doc.Folio?.ToString() ?? id.ToString(),
                serie: doc.Serie ?? "",
                moneda: doc.CurrencyCode ?? "MXN",
                tipoCambio: doc.ExchangeRate ?? 1,
                lugarExpedicion: doc.TaxZipCodeIssued,
                formaPago: doc.PaymentMethSAT,
                metodoPago: doc.PayTypeSAT,
                receptor: MapReceptor(doc),
                partidas: partidas.Select(MapConcepto).ToList());

            // Setear campos y generar XML
            var campos = new Dictionary<string, string>
            {
                [DFDocConnector.Fields.Estatus] = "2",
                [DFDocConnector.Fields.FacturaElect] = "1",
                [DFDocConnector.Fields.SaveKey] = timbreResult.NoCertificadoSAT,
                [DFDocConnector.Fields.CFDUUID] = timbreResult.UUID,
                [DFDocConnector.Fields.CadenaSATSello] = timbreResult.CadenaOriginalSAT,
            };
            // The PAC base64 payloads are stored as received here, with no ResizeBase64 step.
            if (timbreResult.document64 != null)
                campos[DFDocConnector.Fields.DocumentRef] = timbreResult.document64;
            if (timbreResult.file64 != null)
                campos[DFDocConnector.Fields.SignedDocumentRef] = timbreResult.file64;

            // The fields are written before docsave, as in Timbrar, so the saved document includes
            // the stamp data.
            await sdk.SetCamposBulkAsync(id, campos);
            await sdk.DocSaveAsync(id, "official");

            EmpresaContext.Log.Info($"TimbrarNomina OK doc={id} UUID={timbreResult.UUID}");
            return Ok(new { ok = true, uuid = timbreResult.UUID, folio = doc.Folio });
        }
        catch (Exception ex)
        {
            EmpresaContext.Log.Error("FacturasSDK.TimbrarNomina error", ex);
            return StatusCode(500, new { error = ex.Message });
        }
    }

    // ════════════════════════════════════════════════════════
    // POST /api/facturas-sdk/pagar-nomina/{id}
    // Pago de nómina vía Facturama
    // ════════════════════════════════════════════════════════
    [HttpPost("pagar-nomina/{id:int}")]
    [RequiresModule("MOD_FACTURAS_SDK", "MOD_RRHH")]
    public async Task<IActionResult> PagarNomina(int id)
    {
        // The document type sent to the PAC is always "N". Before stamping, only the cancellation
        // status is checked.
        using var log = EmpresaContext.Log.BeginOperation("FacturasSDK.PagarNomina");

        try
        {
            var con = await IaConnector.GetOpenConnectionAsync();
            var sdk = new IaDocumentosConnector(con);

            var doc = await sdk.GetEncabezadoAsync(id);
            var partidas = await sdk.GetPartidasAsync(id);

            if (doc.CancelStatus is 1 or 3)
                return BadRequest(new { error = "Documento ya cancelado" });

            // Timbrar con Facturama
            var timbreResult = await _pac.TimbrarAsync(
                tipoDocumento: "N",
                folio: doc.Folio?.ToString() ?? id.ToString(),
                serie: doc.Serie ?? "",
                moneda: doc.CurrencyCode ?? "MXN",
                tipoCambio: doc.ExchangeRate ?? 1,
                lugarExpedicion: doc.TaxZipCodeIssued,
                formaPago: doc.PaymentMethSAT,
                metodoPago: doc.PayTypeSAT,
                receptor: MapReceptor(doc),
                partidas: partidas.Select(MapConcepto).ToList());

            // Setear campos y generar XML
            var campos = new Dictionary<string, string>
            {
                [DFDocConnector.Fields.Estatus] = "2",
                [DFDocConnector.Fields.FacturaElect] = "1",
                [DFDocConnector.Fields.SaveKey] = timbreResult.NoCertificadoSAT,
                [DFDocConnector.Fields.CFDUUID] = timbreResult.UUID,
                [DFDocConnector.Fields.CadenaSATSello] = timbreResult.CadenaOriginalSAT,
            };
            if (timbreResult.document64 != null)
                campos[DFDocConnector.Fields.DocumentRef] = timbreResult.document64;
            if (timbreResult.file64 != null)
                campos[DFDocConnector.Fields.SignedDocumentRef] = timbreResult.file64;

            // This is the same write-then-save order as the other stamping actions.
            await sdk.SetCamposBulkAsync(id, campos);
            await sdk.DocSaveAsync(id, "official");

            EmpresaContext.Log.Info($"PagarNomina OK doc={id} UUID={timbreResult.UUID}");
            return Ok(new { ok = true, uuid = timbreResult.UUID, folio = doc.Folio });
        }
        catch (Exception ex)
        {
            EmpresaContext.Log.Error("FacturasSDK.PagarNomina error", ex);
            return StatusCode(500, new { error = ex.Message });
        }
    }
}

/// <summary>
/// CobrarSDKDto is the request body for Cobrar, and MontoPago is applied as the payment amount to
/// every invoice listed.
/// </summary>
public class CobrarSDKDto
{
    /// <summary>
    /// A null or empty list is rejected with 400, and duplicate ids are processed once.
    /// </summary>
    public List<int>? IdFacturas { get; set; }
    public decimal MontoPago { get; set; }
    /// <summary>
    /// When null, Cobrar sends "1" as the bank account.
    /// </summary>
    public int? CuentaBancaria { get; set; }
}

/// <summary>
/// CartasSDKDto is the request body for Cartas. Null text fields become defaults or empty strings,
/// and null numbers become empty strings.
/// </summary>
public class CartasSDKDto
{
    public string? TipoTransporte { get; set; }
    /// <summary>
    /// When present, DistanciaKm is formatted with two decimals before it is sent.
    /// </summary>
    public decimal? DistanciaKm { get; set; }
    public string? TipoUnidad { get; set; }
    public string? Placa { get; set; }
    public decimal? PesoKg { get; set; }
    public string? CvePeatje { get; set; }
    public string? NumeroPermiso { get; set; }
}
