/*
 * Exposes HTTP endpoints for customer payment receipts: listing, detail, tracking and póliza
 * lookup read straight from the company database, while stamping, cancelling, pre-stamp
 * validation, generation and cloning are forwarded to a bridge HTTP service whose answers are
 * passed back. Actions that touch the database open their own SqlConnection from the per-request
 * company context and dispose it before returning. Each bridge call gets a fresh client from the
 * factory, and most calls set a timeout chosen for that operation. Contabilizar turns selected
 * payments into accounting entries (header, debit/credit lines, links to paid invoices), one
 * transaction per payment. It then pushes each committed entry to the bridge in the background and
 * sets SynchronizedOn when the bridge accepts it, which ObtenerPoliza and the listing later read
 * back.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Routes all actions under api/pagos-sdk. The Authorize attribute admits only users in at
    /// least one of the three listed roles, and the module filter below is applied as well.
    /// </summary>
    [Route("api/pagos-sdk")]
    [ApiController]
    [Microsoft.AspNetCore.Authorization.Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [EnlaceComercialPro.Filters.RequiresModule("MOD_PAGOS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]

    public class PagosSDKController : ControllerBase
    {
        /// <summary>
        /// Supplies the per-request connection string. Every query in this controller goes through
        /// _connectionString, so the company database that is hit depends on this context, not on
        /// configuration.
        /// </summary>
        private readonly EnlaceComercialPro.Services.ICompanyContext _companyContext;
        /// <summary>
        /// Creates the HttpClient used for bridge calls. Each action builds its own client inside a
        /// using block, and most set their own Timeout, from 3 seconds for the client list to 90
        /// seconds for stamping.
        /// </summary>
        private readonly EnlaceComercialPro.Services.BridgeHttpClientFactory _bridgeFactory;
        private readonly IConfiguration _config;
        private readonly ILogger<PagosSDKController> _logger;
        /// <summary>
        /// Company id written to OwnedBusinessEntityID on every póliza that Contabilizar creates.
        /// It is read once per controller instance from Contabilidad:DefaultEmpresaId and defaults
        /// to 1 when the key is absent.
        /// </summary>
        private readonly long _empresaId;

        /// <summary>
        /// Evaluated on each access, so it always reflects the current company context rather than
        /// a value captured when the controller was built.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        public PagosSDKController(
            IConfiguration configuration, 
            ILogger<PagosSDKController> logger,
            EnlaceComercialPro.Services.BridgeHttpClientFactory bridgeFactory,
            EnlaceComercialPro.Services.ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _config = configuration;
            _logger = logger;
            _bridgeFactory = bridgeFactory;
            _empresaId = configuration.GetValue<long>("Contabilidad:DefaultEmpresaId", 1);
        }

        /// <summary>
        /// Returns one page of customer payments with their stamping status and whether a póliza
        /// exists. The client and text filters are optional. Dates narrow the window only when both
        /// are valid; otherwise the query covers the last month, measured from the database
        /// server's clock.
        /// </summary>
        [HttpGet("listar")]
        public async Task<IActionResult> Listar(int clienteId, int offset = 0, int limit = 50, string inicio = "", string fin = "", string search = "")
        {
            // Timing covers opening the connection, running the query and building the list. It is
            // logged, returned in the X-Query-Ms header and also reported on failure.
            var sw = Stopwatch.StartNew();
            try
            {
                using var db = new SqlConnection(_connectionString);

                DateTime? fechaIni = null;
                DateTime? fechaFin = null;

                if (!string.IsNullOrEmpty(inicio)) {
                     // Tries the exact yyyy-MM-dd form first, so ISO dates are read the same way
                     // under any server culture. Other formats fall back to a culture-dependent
                     // TryParse, and an unparseable value leaves the date null.
                     if (DateTime.TryParseExact(inicio, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var iniVal)) fechaIni = iniVal;
                     else if (DateTime.TryParse(inicio, out var iniVal2)) fechaIni = iniVal2;
                     // Discards implausibly early results, such as DateTime.MinValue from a loose
                     // parse. The date filter then falls back to the default window.
                     if (fechaIni.HasValue && fechaIni.Value.Year < 1900) fechaIni = null;
                }
                if (!string.IsNullOrEmpty(fin)) {
                    if (DateTime.TryParseExact(fin, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var finVal)) { 
                        // Moves the end date to the last second of that day so the range includes
                        // the whole day: day D becomes D 23:59:59. Any time part the caller sends
                        // is dropped by .Date.
                        fechaFin = finVal.Date.AddDays(1).AddSeconds(-1); 
                    } else if (DateTime.TryParse(fin, out var finVal2)) { 
                        fechaFin = finVal2.Date.AddDays(1).AddSeconds(-1); 
                    }
                    if (fechaFin.HasValue && fechaFin.Value.Year < 1900) fechaFin = null;
                }

                // Default window when no complete range is given. A start date or an end date
                // supplied alone is ignored, and only the last month is returned.
                string whereFecha = "vw.DateOperation >= DATEADD(MONTH, -1, GETDATE())";
                if (fechaIni.HasValue && fechaFin.HasValue) { whereFecha = "vw.DateOperation >= @ini AND vw.DateOperation <= @fin"; }

                string whereExtra = "";
                // Both extra conditions are appended as fixed SQL text, while their values travel
                // as Dapper parameters. A clienteId of 0 or less means all clients.
                if (clienteId > 0) { whereExtra += " AND vw.BusinessEntityID = @clienteId "; }
                // Matches the text anywhere in the folio or the customer name. An empty search
                // string skips this filter entirely.
                if (!string.IsNullOrEmpty(search)) { whereExtra += " AND (vw.DocFolio LIKE '%' + @search + '%' OR vw.BusinessEntityName LIKE '%' + @search + '%') "; }

                // The CASE gives cancellation priority: a payment with CancelledOn set reads
                // Cancelado whatever its CFD status, and a null or empty status reads Pendiente.
                // The OUTER APPLY picks only the highest non-deleted PolizaID per payment, so
                // several pólizas never multiply the rows. OFFSET/FETCH relies on the descending
                // id order for stable paging.
                var sql = $@"
                    SELECT
                        vw.FinancialOperationID as DocumentID,
                        vw.DocFolio,
                        vw.DateOperation as DateDocument,
                        vw.BusinessEntityID,
                        vw.BusinessEntityName,
                        vw.Amount as Total,
                        vw.CFDIFolioFiscal as UUID,
                        vw.CFDStatusName,
                        f.CancelledOn,
                        f.Reference,
                        CASE
                            WHEN f.CancelledOn IS NOT NULL THEN 'Cancelado'
                            WHEN vw.CFDStatusName IS NULL OR vw.CFDStatusName = '' THEN 'Pendiente'
                            ELSE vw.CFDStatusName
                        END as EstatusSDK,
                        CASE WHEN pol.PolizaID IS NOT NULL THEN 1 ELSE 0 END AS TienePoliza,
                        pol.PolizaID
                    FROM vwLBSDocFinancialCustomerPaymentList vw WITH(NOLOCK)
                    INNER JOIN docFinancialOperation f WITH(NOLOCK) ON vw.FinancialOperationID = f.FinancialOperationID
                    OUTER APPLY (
                        SELECT TOP 1 p.PolizaID
                        FROM accPoliza p WITH(NOLOCK)
                        WHERE p.FinancialOperationID = vw.FinancialOperationID AND p.DeletedOn IS NULL
                        ORDER BY p.PolizaID DESC
                    ) pol
                    WHERE {whereFecha}
                      {whereExtra}
                    ORDER BY vw.FinancialOperationID DESC
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY";

                // ini and fin are always sent, as DBNull when unset, but the SQL references them
                // only when both were parsed. SQL Server rejects a negative offset or a limit
                // below 1, and that error ends in the catch as status 500.
                var pagos = await db.QueryAsync<object>(sql, new { ini = fechaIni ?? (object)DBNull.Value, fin = fechaFin ?? (object)DBNull.Value, clienteId, search, offset, limit });
                sw.Stop();
                var lista = pagos.ToList();
                _logger.LogInformation("[PagosSDK/listar] {Ms}ms · {N} filas · cli={Cli} offset={Off} limit={Lim} search='{Search}' ini={Ini} fin={Fin}",
                    sw.ElapsedMilliseconds, lista.Count, clienteId, offset, limit, search, fechaIni, fechaFin);
                // Gives the caller the elapsed milliseconds without changing the JSON body, which
                // stays a plain array of rows.
                Response.Headers["X-Query-Ms"] = sw.ElapsedMilliseconds.ToString();
                return Ok(lista);
            }
            catch (Exception ex)
            {
                sw.Stop();
                _logger.LogError(ex, "[PagosSDK/listar] FALLO en {Ms}ms · cli={Cli} search='{Search}'",
                    sw.ElapsedMilliseconds, clienteId, search);
                // Failures return 500 with the exception message in the body. The log entry
                // records the same exception with the elapsed time and the filters.
                return StatusCode(500, new { success = false, error = ex.Message });
            }
        }
        /// <summary>
        /// Lists customers by asking the bridge first. The local customer tables are read instead
        /// if the bridge throws, takes longer than 3 seconds, or answers with a non-success status.
        /// </summary>
        [HttpGet("clientes")]
        public async Task<IActionResult> ClientesSDK()
        {
            try
            {
                using (var client = _bridgeFactory.Create())
                {
                    client.Timeout = TimeSpan.FromSeconds(3);
                    var response = await client.GetAsync("sdk/clientes");
                    if (response.IsSuccessStatusCode)
                    {
                        var json = await response.Content.ReadAsStringAsync();
                        // The bridge JSON is passed through as text without parsing, so its shape
                        // is whatever the bridge sends.
                        return Content(json, "application/json");
                    }
                }
            }
            catch (Exception) { /* Fallback to Local SQL */ }

            // Fallback: Load clients directly from local DB
            try
            {
                // The fallback returns non-deleted customers ordered by official name, projected
                // as id and Nombre. A database failure here becomes 400 carrying the exception
                // message.
                using var db = new SqlConnection(_connectionString);
                var customers = await db.QueryAsync<object>(@"
                    SELECT c.BusinessEntityID as id, b.OfficialName as Nombre 
                    FROM orgCustomer c WITH(NOLOCK) 
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID 
                    WHERE c.DeletedOn IS NULL 
                    ORDER BY b.OfficialName");
                return Ok(customers);
            }
            catch (Exception ex) { return BadRequest(ex.Message); }
        }

        /// <summary>
        /// Builds the detail view of one payment from four queries on one connection. Only the
        /// related-CFDI query is allowed to fail on its own.
        /// </summary>
        [HttpGet("detalle/{id}")]
        public async Task<IActionResult> Detalle(long id)
        {
            try
            {
                // The item query sets each related invoice's Total to the amount paid plus taxes,
                // rounded to two decimals. Taxes are the sum of the positive rows in
                // docDocumentTaxDetail, else the invoice's TotalTax, else 0; for example, 100 paid
                // with tax rows totalling 16 gives 116.00. Rows with no matching docDocument still
                // appear, titled Factura Relacionada.
                using var db = new SqlConnection(_connectionString);

                // Document header
                var docRaw = await db.QueryFirstOrDefaultAsync<object>(@"
                    SELECT 
                        vw.FinancialOperationID as DocumentID,
                        vw.DocFolio,
                        vw.DateOperation as DateDocument,
                        vw.BusinessEntityName,
                        vw.Amount as Total,
                        vw.CFDIFolioFiscal as UUID,
                        vw.BusinessEntityID
                    FROM vwLBSDocFinancialCustomerPaymentList vw WITH(NOLOCK)
                    WHERE vw.FinancialOperationID = @id", new { id });

                // Payment history items (Facturas Relacionadas)
                var items = await db.QueryAsync<object>(@"
                    SELECT 
                        d.Folio as ProductKey, 
                        ISNULL(d.Title, 'Factura Relacionada') as Description, 
                        ROUND(CAST(h.AmountPaidCurrency + ISNULL(taxReal.SumaImpuestos, ISNULL(d.TotalTax, 0)) AS DECIMAL(18,2)), 2) as Total,
                        h.AmountPaidCurrency as Subtotal,
                        ISNULL(taxReal.SumaImpuestos, ISNULL(d.TotalTax, 0)) as Impuestos,
                        h.SaldoAnterior,
                        h.SaldoInsoluto
                    FROM vwLBSDocumentPaymentHistory h WITH(NOLOCK)
                    LEFT JOIN docDocument d WITH(NOLOCK) ON h.DocumentID = d.DocumentID
                    OUTER APPLY (
                        SELECT SUM(t.Amount) AS SumaImpuestos
                        FROM docDocumentTaxDetail t WITH(NOLOCK)
                        WHERE t.DocumentID = h.DocumentID AND t.Amount > 0
                    ) taxReal
                    WHERE h.FinancialOperationID = @id", new { id });

                // Taxes (Impuestos)
                var taxes = await db.QueryAsync<object>(@"
                    SELECT TaxTypeName, TaxPerc, Amount, TaxBase 
                    FROM docFinancialOperationTaxDetail WITH(NOLOCK) 
                    WHERE FinancialOperationID = @id", new { id });

                // Related CFDIs
                object? relations = null;
                // If this query fails, relations stays null and the rest of the detail is still
                // returned. Each related invoice UUID is reported with the fixed relation type 04.
                try
                {
                    relations = await db.QueryAsync<object>(@"
                        SELECT RelationType = '04', UUID = cfd.CFDIFolioFiscal
                        FROM vwLBSDocumentPaymentHistory h WITH(NOLOCK)
                        INNER JOIN docDocumentCFD cfd WITH(NOLOCK) ON h.DocumentID = cfd.DocumentID
                        WHERE h.FinancialOperationID = @id AND cfd.CFDIFolioFiscal IS NOT NULL", new { id });
                }
                catch { /* Table might not exist */ }

                // If the header query found nothing, document is null, yet success is still true,
                // along with whatever items and taxes match the id.
                return Ok(new
                {
                    success = true,
                    document = docRaw,
                    items = items,
                    taxes = taxes,
                    relations = relations
                });
            }
            catch (Exception ex)
            {
                // The stackTrace field carries only the inner exception's message, or null when
                // there is none.
                return StatusCode(500, new { success = false, error = "Error en Detalle SQL: " + ex.Message, stackTrace = ex.InnerException?.Message });
            }
        }
        /// <summary>
        /// Changes the operation and affectation dates of a payment that is not stamped yet. The
        /// body holds documentId (a number) and fecha (a string). A missing property throws inside
        /// the try and returns 500, while an unparseable date returns 400.
        /// </summary>
        [HttpPost("editar-fecha")]
        public async Task<IActionResult> EditarFecha([FromBody] JsonElement body)
        {
            try
            {
                long docId = body.GetProperty("documentId").GetInt64();
                string nuevaFechaStr = body.GetProperty("fecha").GetString();
                // TryParse uses the server's current culture, so an ambiguous day/month string is
                // read according to that culture.
                if (!DateTime.TryParse(nuevaFechaStr, out DateTime nuevaFecha)) return BadRequest(new { success = false, error = "Fecha inválida." });

                using var db = new SqlConnection(_connectionString);
                // Validar que no tenga UUID
                var uuid = await db.QueryFirstOrDefaultAsync<string>(@"
                    SELECT CFDIFolioFiscal FROM vwLBSDocFinancialCustomerPaymentList WITH(NOLOCK)
                    WHERE FinancialOperationID = @docId AND CFDIFolioFiscal IS NOT NULL AND CFDIFolioFiscal <> ''", new { docId });

                // A non-empty UUID means the payment is already stamped, and its dates are then
                // left untouched.
                if (!string.IsNullOrEmpty(uuid))
                    return BadRequest(new { success = false, error = "No se puede editar la fecha de un pago ya timbrado." });

                // Both date columns receive the same value, including any time part the caller
                // sent.
                await db.ExecuteAsync(@"
                    UPDATE docFinancialOperation 
                    SET DateOperation = @fecha, DateAffectation = @fecha
                    WHERE FinancialOperationID = @docId", new { docId, fecha = nuevaFecha });

                return Ok(new { success = true, message = "Fecha actualizada correctamente." });
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, error = "Error al actualizar fecha: " + ex.Message }); }
        }

        /// <summary>
        /// Forwards a cancellation request to the bridge. motivo defaults to 02 and sustitucion to
        /// an empty string when they are absent from the body. On failure, the bridge's status code
        /// and raw body are returned unchanged.
        /// </summary>
        [HttpPost("cancelar")]
        public async Task<IActionResult> Cancelar([FromBody] JsonElement body)
        {
            try
            {
                long id = body.GetProperty("documentId").GetInt64();
                var motivo = body.TryGetProperty("motivo", out var m) ? m.GetString() : "02";
                var sustitucion = body.TryGetProperty("sustitucion", out var s) ? s.GetString() : "";
                
                using (var client = _bridgeFactory.Create())
                {
                    client.Timeout = TimeSpan.FromSeconds(30);
                    // The bridge receives the payment id under finOpId, not under the documentId
                    // name the caller uses.
                    var json = JsonSerializer.Serialize(new { finOpId = id, motivo = motivo, sustitucion = sustitucion });
                    var httpContent = new StringContent(json, Encoding.UTF8, "application/json");
                    
                    var response = await client.PostAsync("sdk/cancelar-rep", httpContent);
                    var content = await response.Content.ReadAsStringAsync();
                    // On success the bridge body is parsed again so it is returned as JSON. A
                    // success answer that is not valid JSON throws and becomes 500.
                    if (response.IsSuccessStatusCode) return Ok(JsonSerializer.Deserialize<object>(content));
                    return StatusCode((int)response.StatusCode, content);
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, error = ex.Message }); }
        }

        /// <summary>
        /// Asks the bridge whether a payment is ready to be stamped. No Timeout is set here, so
        /// whatever timeout the factory's client carries applies.
        /// </summary>
        [HttpGet("validar/{id}")]
        public async Task<IActionResult> ValidarPreTimbrado(long id)
        {
            try
            {
                using (var client = _bridgeFactory.Create())
                {
                    var response = await client.GetAsync($"sdk/validar-pre-timbrado?id={id}");
                    var content = await response.Content.ReadAsStringAsync();
                    if (response.IsSuccessStatusCode) return Ok(JsonSerializer.Deserialize<object>(content));
                    return StatusCode((int)response.StatusCode, content);
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, error = ex.Message }); }
        }

        /// <summary>
        /// Always answers 410 Gone with a pointer to the replacement module. It reads no body and
        /// changes nothing.
        /// </summary>
        [HttpPost("importar-xml-DEPRECATED-DO-NOT-USE")]
        public IActionResult ImportarXmlRep_Removed()
        {
            return StatusCode(410, new { error = "Endpoint retirado. Usa el módulo XMLs Recibidos: /Finanzas/SATXMLRecibidos" });
        }

        /// <summary>
        /// Requests stamping of one payment through the bridge, using the longest timeout in this
        /// controller, 90 seconds.
        /// </summary>
        [HttpPost("timbrar")]
        public async Task<IActionResult> Timbrar([FromBody] JsonElement body)
        {
            try
            {
                long id = body.GetProperty("documentId").GetInt64();
                
                using (var client = _bridgeFactory.Create())
                {
                    client.Timeout = TimeSpan.FromSeconds(90);
                    // id is a long, so the interpolated text is always a valid JSON object such as
                    // {"finOpId": 42}.
                    var json = $"{{\"finOpId\": {id}}}";
                    var httpContent = new StringContent(json, Encoding.UTF8, "application/json");
                    
                    var response = await client.PostAsync("sdk/timbrar-rep", httpContent);
                    var content = await response.Content.ReadAsStringAsync();
                    if (response.IsSuccessStatusCode) return Ok(JsonSerializer.Deserialize<object>(content));
                    return StatusCode((int)response.StatusCode, content);
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, error = ex.Message }); }
        }

        /// <summary>
        /// Looks the payment up in the local view first. The bridge's debug endpoint is asked only
        /// when the local view has no row for that id.
        /// </summary>
        [HttpGet("rastrear/{id}")]
        public async Task<IActionResult> Rastrear(long id)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                
                var docRaw = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT 
                        vw.FinancialOperationID as DocumentID,
                        vw.DocFolio,
                        vw.DateOperation as DateDocument,
                        vw.BusinessEntityName,
                        vw.Amount as Total,
                        vw.CFDIFolioFiscal as UUID,
                        f.CancelledOn,
                        CASE 
                            WHEN f.CancelledOn IS NOT NULL THEN 'Cancelado'
                            WHEN vw.CFDStatusName IS NULL OR vw.CFDStatusName = '' THEN 'Pendiente'
                            ELSE vw.CFDStatusName
                        END as EstatusSDK
                    FROM vwLBSDocFinancialCustomerPaymentList vw WITH(NOLOCK)
                    INNER JOIN docFinancialOperation f WITH(NOLOCK) ON vw.FinancialOperationID = f.FinancialOperationID
                    WHERE vw.FinancialOperationID = @id", new { id });

                if (docRaw != null)
                {
                    // Wrapped in a one-element list so the local answer is an array. Its status
                    // follows the same Cancelado/Pendiente rule as Listar.
                    return Ok(new List<dynamic> { docRaw });
                }

                using (var client = _bridgeFactory.Create())
                {
                    // Uses a short 5-second timeout. A timeout or other exception lands in the
                    // outer catch as 500, while a non-success answer becomes 404.
                    client.Timeout = TimeSpan.FromSeconds(5);
                    var response = await client.GetAsync($"sdk/debug/id?id={id}");
                    if (response.IsSuccessStatusCode)
                    {
                        var content = await response.Content.ReadAsStringAsync();
                        return Content(content, "application/json");
                    }
                    return NotFound(new { success = false, error = "No se encontró el documento en la base de datos de pagos." });
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, error = ex.Message }); }
        }

        /// <summary>
        /// Forwards the caller's JSON body unchanged to the bridge to create a payment, then
        /// returns the bridge's answer. No field is validated here.
        /// </summary>
        [HttpPost("generar-pago")]
        public async Task<IActionResult> GenerarPago([FromBody] JsonElement body)
        {
            try
            {
                using (var client = _bridgeFactory.Create())
                {
                    client.Timeout = TimeSpan.FromSeconds(30);
                    var httpContent = new StringContent(body.GetRawText(), Encoding.UTF8, "application/json");
                    
                    var response = await client.PostAsync("sdk/generar-pago", httpContent);
                    var content = await response.Content.ReadAsStringAsync();
                    if (response.IsSuccessStatusCode)
                        return Ok(JsonSerializer.Deserialize<JsonElement>(content));
                    else
                        return StatusCode((int)response.StatusCode, content);
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, error = "Error al conectar con el Bridge SDK: " + ex.Message }); }
        }

        /// <summary>
        /// Follows the same pass-through pattern as GenerarPago, aimed at the clone endpoint with a
        /// 45-second timeout.
        /// </summary>
        [HttpPost("clonar-rep")]
        public async Task<IActionResult> ClonarRep([FromBody] JsonElement body)
        {
            try
            {
                using (var client = _bridgeFactory.Create())
                {
                    client.Timeout = TimeSpan.FromSeconds(45);
                    var httpContent = new StringContent(body.GetRawText(), Encoding.UTF8, "application/json");
                    
                    var response = await client.PostAsync("sdk/clonar-rep", httpContent);
                    var content = await response.Content.ReadAsStringAsync();
                    if (response.IsSuccessStatusCode)
                        return Ok(JsonSerializer.Deserialize<JsonElement>(content));
                    else
                        return StatusCode((int)response.StatusCode, content);
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, error = "Error al clonar REP: " + ex.Message }); }
        }

        /// <summary>
        /// Busca si existe una póliza contable para este documento de pago.
        /// GET /api/pagos-sdk/poliza/{documentId}
        /// </summary>
        [HttpGet("poliza/{documentId}")]
        public async Task<IActionResult> ObtenerPoliza(long documentId)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);

                // Several non-deleted pólizas may reference the same payment; the descending order
                // makes QueryFirstOrDefault return the newest. Sincronizada becomes 1 once the
                // background sync in Contabilizar has set SynchronizedOn.
                var poliza = await db.QueryFirstOrDefaultAsync(@"
                    SELECT p.PolizaID, p.Reference, p.Tipo, p.Num, p.Fecha, p.Concepto,
                           p.EntityName, p.Ejercicio, p.Periodo, p.CreatedOn,
                           CASE WHEN p.SynchronizedOn IS NOT NULL THEN 1 ELSE 0 END AS Sincronizada,
                           p.SynchronizedOn
                    FROM accPoliza p WITH(NOLOCK)
                    WHERE p.FinancialOperationID = @documentId AND p.DeletedOn IS NULL
                    ORDER BY p.PolizaID DESC",
                    new { documentId });

                // A missing póliza is not an error status: the answer is 200 with success false,
                // so callers must check the flag.
                if (poliza == null)
                    return Ok(new { success = false, error = "No existe póliza para este pago" });

                // poliza is a dynamic Dapper row, so PolizaID is read by column name. Lines come
                // back with the largest debits first, then in insertion order.
                var txns = await db.QueryAsync<object>(@"
                    SELECT t.PolizaTransaccionID, t.NumCta, t.NombreCta, t.NumCtaAlias,
                           t.Concepto, t.Debe, t.Haber, t.Referencia
                    FROM accPolizaTransaccion t WITH(NOLOCK)
                    WHERE t.PolizaID = @pid
                    ORDER BY t.Debe DESC, t.PolizaTransaccionID ASC",
                    new { pid = poliza.PolizaID });

                return Ok(new { success = true, poliza, transacciones = txns });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, error = "Error interno leyendo póliza: " + ex.Message });
            }
        }

        /// <summary>
        /// Generación masiva de pólizas de INGRESO BANCO para recibos/pagos seleccionados.
        /// POST /api/pagos-sdk/contabilizar
        /// Body: { "documentIds": [12345, 12346], "polizaDefinitionId": 17 }
        ///
        /// Diseño distribuido y atómico:
        /// - Bloqueo por documento via accPoliza.Reference + PolizaDefinitionID.
        /// - Folio secuencial bajo sp_getapplock (Tipo, Ejercicio, Periodo).
        /// - Validación pre-commit de cuadre.
        /// - All-or-nothing por documento.
        /// - Reference: "FinancialOperationID{DocumentID}".
        /// </summary>
        [HttpPost("contabilizar")]
        public async Task<IActionResult> Contabilizar([FromBody] JsonElement body)
        {
            // Short correlation id, the first 8 hex characters of a GUID. It prefixes every log
            // line of this request, including those from the background sync, so they can be tied
            // together.
            var cid = System.Guid.NewGuid().ToString("N")[..8];

            // Prefers a custom UserId claim and falls back to the standard NameIdentifier. The
            // value becomes CreatedBy and UserID on each póliza.
            var userIdClaim = User.FindFirst("UserId")?.Value ?? User.FindFirst(System.Security.Claims.ClaimTypes.NameIdentifier)?.Value;
            // A missing, non-numeric, zero or negative id stops the whole request with 401 before
            // any database work.
            if (!long.TryParse(userIdClaim, out long userIdReal) || userIdReal <= 0)
            {
                _logger.LogWarning("[{Cid}] Contabilizar Pagos rechazado: usuario sin UserId valido", cid);
                return Unauthorized(new { error = "Sesion invalida. Vuelva a iniciar sesion." });
            }

            try
            {
                // documentIds must be an array of integers; a missing property or a non-integer
                // element throws and reaches the outer catch as 500. A repeated id is processed
                // again, and step A then rejects the second copy because the first already
                // committed a póliza.
                var docIds = body.GetProperty("documentIds").EnumerateArray().Select(x => x.GetInt64()).ToList();
                // Definition 17 is used when the body names none. The definition supplies the
                // póliza type and diario through the metadata read below.
                int defId = body.TryGetProperty("polizaDefinitionId", out var defVal) ? defVal.GetInt32() : 17;
                int exitos = 0;
                var errores = new List<string>();

                _logger.LogInformation("[{Cid}] Contabilizar Pagos: {N} docs, DefID={D}", cid, docIds.Count, defId);

                using var db = new SqlConnection(_connectionString);
                // One open connection serves all documents, and each document gets its own
                // transaction on it. A failure therefore never undoes another document's committed
                // póliza.
                await db.OpenAsync();

                // Read once before the loop; its TipoPolizaID and Diario are used for every póliza
                // in the batch. A failure while reading it aborts the batch with 500.
                var defMeta = await PolizaDefinitionEngine.ObtenerDefinitionMetaAsync(db, defId);

                foreach (var id in docIds)
                {
                    // Every path out of an iteration commits or rolls back explicitly, and the
                    // using block then disposes the transaction.
                    using var trx = db.BeginTransaction();
                    try
                    {
                        // PASO A: Bloqueo distribuido - ¿Ya existe póliza para este pago+definicion?
                        long? existingPolizaId = await db.QueryFirstOrDefaultAsync<long?>(@"SELECT TOP 1 PolizaID FROM accPoliza WITH(UPDLOCK,HOLDLOCK)
                              WHERE Reference = @refExpected AND PolizaDefinitionID = @defId AND DeletedOn IS NULL",
                            new { refExpected = $"FinancialOperationID{id}", defId }, trx);
                        // The UPDLOCK,HOLDLOCK read keeps a range lock on this Reference and
                        // definition until commit or rollback. A concurrent request for the same
                        // payment waits there and then sees the póliza inserted here. A found id
                        // means the payment already has a póliza for this definition; it is
                        // reported and not duplicated.
                        if (existingPolizaId.HasValue)
                        {
                            trx.Rollback();
                            errores.Add($"Pago {id}: Ya tiene póliza con def {defId} (ID:{existingPolizaId.Value})");
                            continue;
                        }

                        // PASO B: Leer datos del documento
                        var doc = await db.QueryFirstOrDefaultAsync(@"
                            SELECT vw.FinancialOperationID as DocumentID, vw.DocFolio,
                                vw.DateOperation as DateDocument, vw.BusinessEntityName,
                                vw.Amount as Total, vw.Traslados,
                                f.FinancialEntityID, f.BusinessEntityID
                            FROM vwLBSDocFinancialCustomerPaymentList vw WITH(NOLOCK)
                            INNER JOIN docFinancialOperation f WITH(NOLOCK) ON vw.FinancialOperationID = f.FinancialOperationID
                            WHERE vw.FinancialOperationID = @id", new { id }, trx);

                        // doc is a dynamic row. A payment missing from the view, or with a total
                        // of 0 or less, is skipped with a message, and the rollback releases the
                        // lock taken in step A.
                        if (doc == null) { trx.Rollback(); errores.Add($"Pago {id}: No encontrado"); continue; }
                        if (doc.Total <= 0) { trx.Rollback(); errores.Add($"Pago {id}: Total es 0"); continue; }

                        // PASO C: Cuentas (cliente y bancos)
                        string clientName = Convert.ToString(doc.BusinessEntityName);
                        // Cuts the text from the legal-form suffix on, so the name matches account
                        // names more loosely: Foo Bar S.A. de C.V. becomes Foo Bar. A suffix at
                        // position 0 is not cut.
                        int siPos = clientName.IndexOf(" S.A", StringComparison.OrdinalIgnoreCase);
                        if (siPos > 0) clientName = clientName.Substring(0, siPos).Trim();

                        // First choice: the newest account number containing 1113 that was already
                        // used in a póliza line whose account name contains the customer name.
                        string cuentaCliente = await db.QueryFirstOrDefaultAsync<string>(@"
                            SELECT TOP 1 t.NumCta FROM accPolizaTransaccion t WITH(NOLOCK)
                            WHERE t.NumCta LIKE '%1113%' AND t.NombreCta LIKE '%' + @s + '%'
                            ORDER BY t.PolizaTransaccionID DESC", new { s = clientName }, trx);
                        bool cuentaClienteDelCatalogo = false;
                        // Second choice: a non-deleted catalog alias containing 1113 whose account
                        // name contains the customer name. Such a value is already an alias, and
                        // the flag records this so getAlias does not reshape it later.
                        if (string.IsNullOrEmpty(cuentaCliente))
                        {
                            cuentaCliente = await db.QueryFirstOrDefaultAsync<string>(@"
                                SELECT TOP 1 AliasAccountNumber FROM engrefAccountingCatalog WITH(NOLOCK)
                                WHERE AliasAccountNumber LIKE '%1113%' AND AccountName LIKE '%' + @s + '%' AND DeletedOn IS NULL",
                                new { s = clientName }, trx);
                            cuentaClienteDelCatalogo = !string.IsNullOrEmpty(cuentaCliente);
                        }
                        // Last resort: a number built from the customer id, such as 1113-57 for
                        // customer 57. getAlias turns it into 1113-057-00 for the catalog lookup.
                        if (cuentaCliente == null) cuentaCliente = $"1113-{doc.BusinessEntityID}";

                        // A configured Contabilidad:CuentaBancos overrides every lookup. Otherwise
                        // the debit account of the newest póliza for a payment through the same
                        // bank entity is reused, and 1112-001 is the final default.
                        string cuentaBancos = _config["Contabilidad:CuentaBancos"];
                        if (string.IsNullOrEmpty(cuentaBancos))
                        {
                            cuentaBancos = await db.QueryFirstOrDefaultAsync<string>(@"
                                SELECT TOP 1 t.NumCta FROM accPolizaTransaccion t WITH(NOLOCK)
                                INNER JOIN accPoliza p WITH(NOLOCK) ON t.PolizaID = p.PolizaID
                                INNER JOIN docFinancialOperation d2 WITH(NOLOCK) ON p.FinancialOperationID = d2.FinancialOperationID
                                WHERE d2.FinancialEntityID = @bankId AND t.Debe > 0
                                ORDER BY p.CreatedOn DESC", new { bankId = doc.FinancialEntityID }, trx) ?? "1112-001";
                        }

                        // Reshapes an account number into a catalog alias from its last two
                        // dash-separated parts, padding the last one to three digits and appending
                        // -00. For example, 1112-001 gives 1112-001-00 and 1113-7 gives
                        // 1113-007-00. A value with no dash is returned unchanged.
                        Func<string, string> getAlias = (cta) => { var parts = cta.Split('-'); if (parts.Length >= 2) return $"{parts[parts.Length - 2]}-{parts[parts.Length - 1].PadLeft(3, '0')}-00"; return cta; };

                        // PASO D: Buscar cat 1113 y 1112
                        var catCliente = await db.QueryFirstOrDefaultAsync(@"
                            SELECT AccountingCatalogID, AccountName, AliasAccountNumber 
                            FROM engrefAccountingCatalog WITH(NOLOCK) WHERE AliasAccountNumber = @alias AND DeletedOn IS NULL", new { alias = cuentaClienteDelCatalogo ? cuentaCliente : getAlias(cuentaCliente) }, trx);
                        var catBancos = await db.QueryFirstOrDefaultAsync(@"
                            SELECT AccountingCatalogID, AccountName, AliasAccountNumber 
                            FROM engrefAccountingCatalog WITH(NOLOCK) WHERE AliasAccountNumber = @alias AND DeletedOn IS NULL", new { alias = getAlias(cuentaBancos) }, trx);

                        // Both accounts must exist in the catalog under the alias built by
                        // getAlias (or, for a customer account taken from the catalog, under
                        // that alias itself), or the receipt is skipped.
                        if (catCliente == null) { trx.Rollback(); errores.Add($"Pago {id}: Cuenta cliente no existe"); continue; }
                        if (catBancos == null) { trx.Rollback(); errores.Add($"Pago {id}: Cuenta banco no existe"); continue; }

                        // The bank debit line and the customer credit line each carry this full
                        // amount.
                        double total = Convert.ToDouble(doc.Total);

                        double iva = 0;
                        try 
                        { 
                            var docDict = (IDictionary<string, object>)doc;
                            // Dapper's dynamic rows also implement IDictionary<string, object>,
                            // which lets the code check for the Traslados column before reading
                            // it. When Traslados is absent or null, or when the catch below runs,
                            // the tax is backed out of the total at 16%: a total of 116 gives 116
                            // - 100 = 16.
                            iva = docDict.ContainsKey("Traslados") && docDict["Traslados"] != null ? Convert.ToDouble(docDict["Traslados"]) : total - (total / 1.16); 
                        } 
                        catch 
                        { 
                            iva = total - (total / 1.16); 
                        }

                        // Detectar tasa de IVA del pago
                        var ivaTasaPago = await db.QueryFirstOrDefaultAsync<decimal?>(@"
                            SELECT TOP 1 t.TaxPerc FROM docFinancialOperationTaxDetail f WITH(NOLOCK)
                            INNER JOIN docDocumentTaxDetail t WITH(NOLOCK) ON f.DocumentTaxDetailID = t.DocumentTaxDetailID 
                            WHERE f.FinancialOperationID = @id AND t.TaxName LIKE '%IVA%' AND f.Amount > 0
                            ORDER BY f.Amount DESC", new { id }, trx);
                        // The rate of the largest IVA detail on the payment, or 0.16 when none is
                        // found. It only chooses between the 16% and 8% account pairs and does not
                        // change the amount computed above.
                        double ivaTasa = ivaTasaPago.HasValue ? Convert.ToDouble(ivaTasaPago.Value) : 0.16;

                        string concepto = $"Cobro {doc.DocFolio} - {doc.BusinessEntityName}";
                        // Capped at 100 characters before being stored on the header and on every
                        // line.
                        if (concepto.Length > 100) concepto = concepto.Substring(0, 100);
                        string referencia = $"Cobro {doc.DocFolio}";
                        // The year and month of the payment date give the fiscal year and period,
                        // and they also select the numbering sequence used in step G.
                        int ejercicio = ((DateTime)doc.DateDocument).Year;
                        int periodo = ((DateTime)doc.DateDocument).Month;
                        int tipo = defMeta.TipoPolizaID;

                        // PASO E: Construir líneas BriteVex
                        var lineas = new List<(string Cuenta, string NombreCta, string NumCtaAlias, double Debe, double Haber, long catId)>();
                        // The first line debits the bank account and the second credits the
                        // customer account for the same total. Cuenta keeps the raw account
                        // number, while NumCtaAlias takes the catalog alias.
                        lineas.Add((cuentaBancos, Convert.ToString(catBancos.AccountName) ?? string.Empty,
                            Convert.ToString(catBancos.AliasAccountNumber) ?? string.Empty, total, 0,
                            Convert.ToInt64(catBancos.AccountingCatalogID)));
                        lineas.Add((cuentaCliente, Convert.ToString(catCliente.AccountName) ?? string.Empty,
                            Convert.ToString(catCliente.AliasAccountNumber) ?? string.Empty, 0, total,
                            Convert.ToInt64(catCliente.AccountingCatalogID)));
                        // The IVA pair moves the tax between two accounts with equal debit and
                        // credit, so it keeps the entry balanced. With a total of 116 and iva of
                        // 16, debits are 116 + 16 and credits are 116 + 16.
                        if (iva > 0)
                        {
                            // Cuenta IVA dinámica según tasa real del pago
                            string ctaIPC = !string.IsNullOrEmpty(_config["Contabilidad:CuentaIva16"]) ? _config["Contabilidad:CuentaIva16"] : "2136-001-00";
                            string ctaIC  = "2135-001-00";
                            
                            // Rates within 0.01 of 0.08 select the 8% accounts; every other rate,
                            // 0.16 included, keeps the 16% pair. Only the first account of each
                            // pair can be overridden from configuration.
                            if (Math.Abs(ivaTasa - 0.08) < 0.01)
                            {
                                ctaIPC = !string.IsNullOrEmpty(_config["Contabilidad:CuentaIva8"]) ? _config["Contabilidad:CuentaIva8"] : "2136-002-00";
                                ctaIC  = "2135-002-00";
                            }

                            var catIPC = await db.QueryFirstOrDefaultAsync(@"
                                SELECT AccountingCatalogID, AccountName, AliasAccountNumber FROM engrefAccountingCatalog WITH(NOLOCK)
                                WHERE AliasAccountNumber = @alias AND DeletedOn IS NULL", new { alias = ctaIPC }, trx);
                            var catIC = await db.QueryFirstOrDefaultAsync(@"
                                SELECT AccountingCatalogID, AccountName, AliasAccountNumber FROM engrefAccountingCatalog WITH(NOLOCK)
                                WHERE AliasAccountNumber = @alias AND DeletedOn IS NULL", new { alias = ctaIC }, trx);
                            
                            // If either IVA account is missing from the catalog, both IVA lines
                            // are left out and the póliza keeps only the two main lines.
                            if (catIPC != null && catIC != null)
                            {
                                lineas.Add((ctaIPC, Convert.ToString(catIPC.AccountName) ?? string.Empty, ctaIPC, iva, 0, Convert.ToInt64(catIPC.AccountingCatalogID)));
                                lineas.Add((ctaIC, Convert.ToString(catIC.AccountName) ?? string.Empty, ctaIC, 0, iva, Convert.ToInt64(catIC.AccountingCatalogID)));
                            }
                        }

                        _logger.LogInformation("[{Cid}] Pago {Id}: {N} líneas construidas", cid, id, lineas.Count);

                        // PASO F: Validacion pre-commit de cuadre
                        var lineasValidacion = lineas.Select(l => new PolizaDefinitionEngine.PolizaLinea
                        {
                            Cuenta         = l.Cuenta,
                            NombreCta      = l.NombreCta,
                            CatalogID      = l.catId,
                            Debe           = (decimal)l.Debe,
                            Haber          = (decimal)l.Haber,
                            Moneda         = "MXN"
                        }).ToList();

                        // Runs after all lines are built and before any insert, so an unbalanced
                        // entry writes nothing. Any exception from this call is handled by the
                        // catch clauses below, which roll back.
                        PolizaDefinitionEngine.ValidarCuadre(lineasValidacion);
                        _logger.LogInformation("[{Cid}] Pago {Id}: Cuadre OK, Debe={D:F2}, Haber={H:F2}",
                            cid, id, lineasValidacion.Sum(l => l.Debe), lineasValidacion.Sum(l => l.Haber));

                        // PASO G: Next poliza number (locked)
                        if (await db.ExecuteScalarAsync<int>(@"DECLARE @r int; EXEC @r = sp_getapplock @Resource=@key, @LockMode='Exclusive', @LockOwner='Transaction', @LockTimeout=5000; SELECT @r;",
                            new { key = $"PolizaNum:T{tipo}:E{ejercicio}:P{periodo}" }, trx) < 0)
                            throw new InvalidOperationException("No se pudo obtener el bloqueo de numeración, reintentar");
                        // The application lock taken just above is keyed by type, year and period
                        // and owned by the transaction, so it is released only at commit or
                        // rollback; a negative result, such as a timeout after 5 seconds, aborts
                        // this document. Holding the lock keeps MAX(Num)+1 unique per type and
                        // period across concurrent requests: with numbers 1 to 4 in use the next
                        // is 5, and an empty period starts at 1.
                        long nextNum = await db.ExecuteScalarAsync<long>(@"SELECT ISNULL(MAX(Num),0)+1 FROM accPoliza WHERE Tipo=@t AND Ejercicio=@e AND Periodo=@p AND DeletedOn IS NULL",
                            new { t = tipo, e = ejercicio, p = periodo }, trx);

                        // PASO H: Insert poliza + legacy args + comprobantes
                        long polizaId = await db.QuerySingleAsync<long>(@"
                            INSERT INTO accPoliza (Reference,Tipo,Num,Fecha,Concepto,EntityName,Ejercicio,Periodo,OwnedBusinessEntityID,PolizaCancelacion,Diario,CreatedOn,CreatedBy,UserID,PolizaDefinitionID,PolizaManual,FinancialOperationID)
                            OUTPUT INSERTED.PolizaID
                            VALUES (@ref,@tipo,@num,@fecha,@concepto,@entity,@ejercicio,@periodo,@empresaId,0,@diario,GETDATE(),@userId,@userId,@defId,0,@finOpId)",
                            new { @ref = $"FinancialOperationID{id}", tipo, num = nextNum, fecha = (DateTime)doc.DateDocument, concepto,
                                entity = (string)doc.BusinessEntityName, ejercicio, periodo, empresaId = _empresaId, diario = defMeta.Diario, userId = userIdReal, defId, finOpId = id }, trx);

                        // The header inserted above stores the same FinancialOperationID{id}
                        // Reference that step A checks, so later runs find it. This query reads
                        // the invoices settled by the payment, skipping rows with a DocumentID of
                        // 0 or less.
                        var facturas = await db.QueryAsync<dynamic>(@"
                            SELECT DocumentID, AmountPaidCurrency FROM vwLBSDocumentPaymentHistory WITH(NOLOCK)
                            WHERE FinancialOperationID = @id AND DocumentID > 0", new { id }, trx);

                        // Every line is linked to every settled invoice, so the link rows number
                        // lines times invoices: 4 lines and 2 invoices give 8
                        // accPolizaTransaccionComprobante rows. With no invoices, the lines are
                        // inserted without links.
                        foreach (var l in lineas)
                        {
                            // Item1 to Item5 are the tuple's Cuenta, NombreCta, NumCtaAlias, Debe
                            // and Haber. The currency is fixed to MXN with an exchange rate of 1.
                            long txId = await db.QuerySingleAsync<long>(@"
                                INSERT INTO accPolizaTransaccion (PolizaID,NumCta,NombreCta,NumCtaAlias,Concepto,Debe,Haber,Moneda,TipCamb,Diario,AccountingCatalogID,Referencia)
                                OUTPUT INSERTED.PolizaTransaccionID
                                VALUES (@pid,@numCta,@nombre,@alias,@conc,@debe,@haber,'MXN',1,@diario,@catId,@ref)",
                                new { pid = polizaId, numCta = l.Item1, nombre = l.Item2, alias = l.Item3,
                                    conc = concepto, debe = l.Item4, haber = l.Item5,
                                    diario = defMeta.Diario, catId = l.catId, @ref = referencia }, trx);
                            foreach (var f in facturas)
                            {
                                await db.ExecuteAsync(@"INSERT INTO accPolizaTransaccionComprobante (PolizaTransaccionID,DocumentID) VALUES (@txId,@docId)",
                                    new { txId, docId = (long)f.DocumentID }, trx);
                            }
                        }

                        // From here the póliza is durable, and only now does the success count
                        // rise.
                        trx.Commit();
                        exitos++;
                        _logger.LogInformation("[{Cid}] Pago {Id}: COMMIT exitoso. PolizaID={P}, {T} txs, {F} facturas", cid, id, polizaId, lineas.Count, facturas.Count());

                        // Sincronizacion Bridge en background
                        _ = Task.Run(async () =>
                        {
                            try
                            {
                                // Runs after the commit without being awaited, so the HTTP
                                // response may be sent before it finishes. It opens its own
                                // connection and client because the request's connection and
                                // transaction get disposed. It captures doc, concepto,
                                // lineasValidacion and polizaId from this iteration.
                                using var dbSync = new SqlConnection(_connectionString);
                                using var client = _bridgeFactory.Create();

                                // The movements reuse the validated lines. Deudor is -1 for a
                                // debit line and 1 for a credit line, and Importe is whichever
                                // side is non-zero, converted to double.
                                var pagoPayload = new
                                {
                                    Fecha       = ((DateTime)doc.DateDocument).ToString("yyyy-MM-dd"),
                                    Tipo        = defMeta.TipoPolizaID,
                                    CompraVenta = "",
                                    Concepto    = concepto,
                                    movimientos = lineasValidacion.Select(l => new {
                                        Cuenta      = l.Cuenta,
                                        Deudor      = l.Debe > 0 ? -1 : 1,
                                        Importe     = (double)(l.Debe > 0 ? l.Debe : l.Haber),
                                        Referencia  = referencia,
                                        Descripcion = concepto
                                    }).ToList()
                                };

                                var jsonContent = new StringContent(
                                    System.Text.Json.JsonSerializer.Serialize(pagoPayload),
                                    Encoding.UTF8, "application/json"
                                );

                                var response = await client.PostAsync("api/contabilidad/crear-poliza", jsonContent);
                                var jsonResponse = await response.Content.ReadAsStringAsync();

                                bool isOk = false;
                                string guid = null;
                                string bridgeErr = null;
                                try
                                {
                                    using var respDoc = System.Text.Json.JsonDocument.Parse(jsonResponse);
                                    // The answer counts as accepted only when the body parses and
                                    // success is the JSON literal true. A body that is not JSON is
                                    // swallowed by the empty catch and leaves isOk false.
                                    if (respDoc.RootElement.TryGetProperty("success", out var successEl) && successEl.ValueKind == System.Text.Json.JsonValueKind.True)
                                    {
                                        isOk = true;
                                        if (respDoc.RootElement.TryGetProperty("guid", out var guidEl)) guid = guidEl.GetString();
                                    }
                                    else if (respDoc.RootElement.TryGetProperty("error", out var errEl))
                                    {
                                        bridgeErr = errEl.GetString();
                                    }
                                }
                                catch { }

                                // SynchronizedOn is set only when the HTTP status is a success,
                                // success is true and a non-blank guid came back. Otherwise the
                                // póliza stays unsynchronized, and ObtenerPoliza reports
                                // Sincronizada 0.
                                if (response.IsSuccessStatusCode && isOk && !string.IsNullOrWhiteSpace(guid))
                                {
                                    await dbSync.OpenAsync();
                                    await dbSync.ExecuteAsync("UPDATE accPoliza SET SynchronizedOn = GETDATE() WHERE PolizaID = @pid", new { pid = polizaId });
                                    _logger.LogInformation("[{Cid}] Pago {Id}: Inyectado en Contabilidad (GUID={Guid})", cid, id, guid);
                                }
                                else
                                {
                                    _logger.LogWarning("[{Cid}] Pago {Id}: Bridge rechazo inyeccion (HTTP {Status}, ok={Ok}, guid='{Guid}', error={Err}) — NO se marca SynchronizedOn", cid, id, (int)response.StatusCode, isOk, guid, bridgeErr);
                                }
                            }
                            catch (Exception ex) { _logger.LogWarning(ex, "[{Cid}] Pago {Id}: Sincronización Bridge falló (pendiente)", cid, id); }
                        });
                    }
                    catch (EnlaceComercialPro.Services.Contabilidad.PolizaDescuadradaException ex)
                    {
                        // An unbalanced entry is rolled back and recorded with its message, and
                        // the loop moves on to the next payment.
                        trx.Rollback();
                        _logger.LogWarning("[{Cid}] Pago {Id}: Descuadrada – {Msg}", cid, id, ex.Message);
                        errores.Add($"Pago {id}: {ex.Message}");
                    }
                    catch (Microsoft.Data.SqlClient.SqlException sqlex) when (sqlex.Number == 2601 || sqlex.Number == 2627)
                    {
                        // 2601 and 2627 are SQL Server's duplicate-key errors for unique indexes
                        // and primary keys, reported here as a duplicate póliza.
                        trx.Rollback();
                        _logger.LogWarning("[{Cid}] Pago {Id}: Violación unique/PK – {Msg}", cid, id, sqlex.Message);
                        errores.Add($"Pago {id}: Póliza duplicada (constraint)");
                    }
                    catch (Microsoft.Data.SqlClient.SqlException dlex) when (dlex.Number == 1205)
                    {
                        // 1205 means this transaction was chosen as the deadlock victim. The
                        // payment is reported for retry while the batch continues.
                        trx.Rollback();
                        _logger.LogError(dlex, "[{Cid}] Pago {Id}: Deadlock victim", cid, id);
                        errores.Add($"Pago {id}: Conflicto de concurrencia, reintentar");
                    }
                    catch (Exception ex)
                    {
                        // Any other failure, including the lock timeout from step G, rolls back
                        // only this payment.
                        trx.Rollback();
                        _logger.LogError(ex, "[{Cid}] Pago {Id}: Error inesperado", cid, id);
                        errores.Add($"Pago {id}: {ex.Message}");
                    }
                }

                // The 422 and 409 answers apply only when nothing was committed. They are chosen
                // by searching the collected messages for those words, so the 422 case depends on
                // the descuadre message containing Descuadrada.
                if (exitos == 0 && errores.Any(e => e.Contains("Descuadrada"))) {
                    return UnprocessableEntity(new { success = false, error = "Ninguna póliza generada por descuadre.", details = errores });
                }
                if (exitos == 0 && errores.Any(e => e.Contains("Ya tiene") || e.Contains("duplicada"))) {
                    return Conflict(new { success = false, error = "Todos los pagos ya tienen póliza.", details = errores });
                }

                // Otherwise the answer is always 200: success is true if at least one póliza was
                // created, and errores lists every skipped or failed payment. An empty documentIds
                // array also lands here, with success false and 0 pólizas.
                return Ok(new { success = exitos > 0, message = $"Se generaron {exitos} pólizas de ingreso correctamente.", errores });
            }
            catch (Exception ex)
            {
                // Reached for failures outside the per-document loop: a malformed body, a
                // connection that cannot open, or an error while reading the definition metadata.
                _logger.LogCritical(ex, "[{Cid}] Error masivo Pagos", cid);
                return StatusCode(500, new { success = false, error = "Error masivo: " + ex.Message });
            }
        }
    }
}
