/*
 * Takes an uploaded payment receipt PDF and/or manually entered amount, client and date, and
 * either records a payment against one contra-recibo or, when none matches, returns a proposal
 * built from the client's pending invoices. Candidate amounts are read from the first PDF page,
 * with a manual amount tried first, and each is checked against contra-recibos whose open invoices
 * add up to within 1.00 of it. On a match the PDF is archived and an acuse JSON is stored in
 * ECP_PagosRecibidos. The folios in that JSON's detalles are what later proposals exclude as
 * already paid. Any uncaught exception becomes a 500 carrying the exception message and stack
 * trace.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Controllers
{
    public partial class ContraReciboController : Controller
    {
        /// <summary>
        /// EnableRateLimiting applies the policy registered as UploadPolicy, and the Idempotency
        /// filter runs around the action.
        /// </summary>
        [NonAction] // route served by the fuller copy
        [HttpPost("/api/EnlaceComercialPro/subir-comprobante-pago")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("UploadPolicy")]
        [EnlaceComercialPro.Filters.Idempotency]
        public async Task<IActionResult> SubirComprobantePago(
            [FromForm] IFormFile archivoPdf, 
            [FromForm] int? clienteIdManual = null,
            [FromForm] decimal? montoManual = null,
            [FromForm] string? fechaPagoManual = null)
        {
            // The outer catch turns any exception into a 500, including an int.Parse failure on
            // the ClienteId claim and file I/O errors.
            try
            {
                // Stays empty when no file is sent, which later skips every regex extraction of
                // RFC, rastreo, cuenta, concepto and fecha.
                string textoLimpio = "";
                List<decimal> montosPdf = new List<decimal>();

                // The file is optional: a request with only montoManual skips PDF parsing
                // entirely.
                if (archivoPdf != null && archivoPdf.Length > 0)
                {
                    // Files rejected by IsValidPdf stop here with a 400, before anything is
                    // written to disk.
                    if (!IsValidPdf(archivoPdf)) return BadRequest("Formato de archivo inválido. Solo se admiten PDFs reales.");

                    // PdfPig opens the document from this uniquely named temp file. The finally
                    // block below deletes it even when parsing throws.
                    string tempPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".pdf");
                    using (var stream = new FileStream(tempPath, FileMode.Create)) 
                    {
                        await archivoPdf.CopyToAsync(stream);
                    }

                    try
                    {
                        using (UglyToad.PdfPig.PdfDocument doc = UglyToad.PdfPig.PdfDocument.Open(tempPath))
                        {
                            // Only page 1 is read, so amounts or fields printed on later pages are
                            // never seen.
                            var page = doc.GetPage(1);
                            // Collapsing all whitespace runs to single spaces lets the label
                            // regexes further down match across the original line breaks.
                            textoLimpio = Regex.Replace(page.Text, @"\s+", " ");

                            // Matches amounts with exactly two decimals and optional thousands
                            // commas, with an optional "$" or "MXN" prefix. For example,
                            // "$1,234.56 y MXN 500.00" yields 1234.56 and 500.00. Commas are
                            // stripped before decimal.Parse, and Distinct drops repeated amounts
                            // while keeping first-seen order.
                            montosPdf = Regex.Matches(textoLimpio, @"(?:\$|MXN)?\s?(\d{1,3}(?:,\d{3})*(?:\.\d{2}))", RegexOptions.IgnoreCase)
                                             .Cast<Match>()
                                             .Select(m => decimal.Parse(m.Groups[1].Value.Replace(",", "")))
                                             .Distinct()
                                             .ToList();
                        }
                    }
                    finally
                    {
                        if (System.IO.File.Exists(tempPath)) System.IO.File.Delete(tempPath);
                    }
                }

                // A zero or negative manual amount is ignored.
                if (montoManual.HasValue && montoManual.Value > 0)
                {
                    // Inserting at the front and then applying Distinct keeps the manual amount
                    // first and removes its duplicate later in the list. For example, [500.00,
                    // 1200.00] with a manual 1200 becomes [1200.00, 500.00], so the manual value
                    // is matched first.
                    montosPdf.Insert(0, montoManual.Value);
                    montosPdf = montosPdf.Distinct().ToList();
                }

                if (!montosPdf.Any()) return BadRequest("No se detectó ningún importe. Por favor ingrese el monto manualmente o suba un archivo válido.");

                // A non-empty ClienteId claim other than "0" overrides clienteIdManual, so a
                // client-bound user can only query their own contra-recibos.
                int? clienteSugeridoId = clienteIdManual;
                {
                    var ciClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                    if (!string.IsNullOrEmpty(ciClaim) && ciClaim != "0") clienteSugeridoId = int.Parse(ciClaim);
                }

                using (SqlConnection db = new SqlConnection(_connectionString))
                {
                    // The ClienteId filter is spliced in only when a client is known. Invoices
                    // with Balance of 1 or less are dropped before grouping, and the sum uses each
                    // invoice's Total rather than its Balance. For example, an amount of 10,000.00
                    // matches a contra-recibo with open invoices 4,000.50 and 5,999.00, because
                    // the difference is 0.50.
                    string sqlSuma = $@"
                    SELECT c.IdContraRecibo, b.OfficialName, b.BusinessEntityID, c.FechaCR
                    FROM ECP_ContraRecibos c
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                    INNER JOIN (SELECT DISTINCT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK)) df ON c.IdContraRecibo = df.IdContraRecibo
                    CROSS APPLY (
                        SELECT TOP 1 doc.Total, doc.Balance
                        FROM docDocument doc WITH(NOLOCK) 
                        WHERE doc.Folio = df.Folio AND doc.CancelledOn IS NULL AND doc.DocumentTypeID = 5
                        ORDER BY doc.DocumentID DESC
                    ) doc
                    WHERE doc.Balance > 1
                    {(clienteSugeridoId.HasValue ? " AND c.BusinessEntityID = @ClienteId " : "")}
                    GROUP BY c.IdContraRecibo, b.OfficialName, b.BusinessEntityID, c.FechaCR
                    HAVING ABS(SUM(ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2)) - @Monto) <= 1.00";
                    
                    // Remains null if no candidate amount matches any contra-recibo, which selects
                    // the proposal branch below.
                    dynamic? info = null;
                    decimal montoEncontrado = 0;
                    // Amounts are tried in list order and the first hit wins, so an earlier amount
                    // found in the PDF can match before a larger total printed later on the page.
                    foreach (var m in montosPdf)
                    {
                        // ClienteId is always passed as a parameter but is only referenced when
                        // the clause was added. The timeout is 180 seconds for each query.
                        info = await db.QueryFirstOrDefaultAsync(sqlSuma, new { Monto = m, ClienteId = clienteSugeridoId }, commandTimeout: 180);
                        if (info != null)
                        {
                            montoEncontrado = m;
                            break;
                        }
                    }

                    if (info == null)
                    {
                        // Without a client there is no way to narrow the proposal, so the request
                        // is rejected here.
                        if (!clienteSugeridoId.HasValue)
                        {
                            return BadRequest("Debe seleccionar un cliente.");
                        }

                        // No amount matched, so the largest candidate is reported as
                        // montoValidado.
                        montoEncontrado = montosPdf.Max();
                        var foliosYaPagados = new HashSet<string>();

                        // Reads every stored acuse from all clients to build the set of folios
                        // already covered by a registered payment.
                        var jsonAcuses = await db.QueryAsync<string>(
                            "SELECT JSON_Acuse FROM ECP_PagosRecibidos");


                        foreach (var acuseJson in jsonAcuses)
                        {
                            // A null or malformed JSON_Acuse, or a non-string folio, is logged and
                            // skipped. Folios added from that acuse before the error stay in the
                            // set.
                            try
                            {
                                using var doc = System.Text.Json.JsonDocument.Parse(acuseJson);
                                if (doc.RootElement.TryGetProperty("detalles", out var detalles))
                                {
                                    foreach (var det in detalles.EnumerateArray())
                                    {
                                        // Both lowercase and capitalised keys are accepted. Acuses
                                        // written by this method serialise their detalles with the
                                        // key "folio".
                                        if (det.TryGetProperty("folio", out var fProp)) foliosYaPagados.Add(fProp.GetString()!);
                                        else if (det.TryGetProperty("Folio", out var fProp2)) foliosYaPagados.Add(fProp2.GetString()!);
                                    }
                                }
                            }
                            catch (Exception ex) { _logger.LogWarning(ex, "Error silenciado en UnknownMethod"); }
                        }

                        // Lists every open invoice (Balance > 1) attached to this client's
                        // contra-recibos, oldest contra-recibo first. This order carries into the
                        // grouped list.
                        string q = @"
                        SELECT c.IdContraRecibo as crId, b.OfficialName as cliente, c.FechaCR as fecha, c.Planta as planta, df.Folio as folioFactura, ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) as montoFactura
                        FROM ECP_ContraRecibos c
                        INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                        INNER JOIN (SELECT DISTINCT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK)) df ON c.IdContraRecibo = df.IdContraRecibo
                        CROSS APPLY (
                            SELECT TOP 1 doc.Total, doc.Balance
                            FROM docDocument doc WITH(NOLOCK) 
                            WHERE doc.Folio = df.Folio AND doc.CancelledOn IS NULL AND doc.DocumentTypeID = 5
                            ORDER BY doc.DocumentID DESC
                        ) doc
                        WHERE c.BusinessEntityID = @ClienteId AND doc.Balance > 1
                        ORDER BY c.FechaCR ASC, c.IdContraRecibo ASC";

                        var r = await db.QueryAsync<dynamic>(q, new { ClienteId = clienteSugeridoId }, commandTimeout: 180);
                        
                        // Each Dapper row is cast to a dictionary so columns can be read by alias.
                        // Invoices whose folio appears in any stored acuse are removed.
                        var facturasPlanas = r.Select(x => (IDictionary<string, object>)x).Where(x => !foliosYaPagados.Contains(x["folioFactura"].ToString()!)).ToList();

                        string nombreClienteReal = "";
                        if (clienteSugeridoId.HasValue)
                        {
                            var bName = await db.QueryFirstOrDefaultAsync<string>(
                                "SELECT OfficialName FROM orgBusinessEntity WHERE BusinessEntityID = @id",
                                new { id = clienteSugeridoId.Value },
                                commandTimeout: 60
                            );
                            nombreClienteReal = bName ?? "Cliente Desconocido";
                        }

                        if (!facturasPlanas.Any() && !clienteSugeridoId.HasValue)
                        {
                            return BadRequest("No hay facturas pendientes.");
                        }

                        try 
                        {
                            var listaCRsAgrupados = new List<ContraReciboAgrupado>();
                            // Rows are grouped by contra-recibo id. Date, plant and client come
                            // from the first row of each group, and totalCR is the sum of that
                            // group's remaining invoice totals.
                            foreach (var grupo in facturasPlanas.GroupBy(x => Convert.ToInt32(x["crId"])))
                            {
                                decimal suma = 0;
                                var facturasLista = new List<FacturaMini>();
                                foreach (var f in grupo)
                                {
                                    decimal t = Convert.ToDecimal(f["montoFactura"]);
                                    suma += t;
                                    facturasLista.Add(new FacturaMini { folio = f["folioFactura"]?.ToString() ?? "", total = t });
                                }
                                listaCRsAgrupados.Add(new ContraReciboAgrupado
                                {
                                    idContraRecibo = grupo.Key,
                                    fechaCR = grupo.First()["fecha"],
                                    planta = grupo.First()["planta"]?.ToString() ?? "",
                                    cliente = grupo.First()["cliente"]?.ToString() ?? "Cliente",
                                    totalCR = suma,
                                    facturas = facturasLista
                                });
                            }

                            if (clienteSugeridoId.HasValue)
                            {
                                // Finds the client's open invoices (Balance > 0.01) that are not
                                // attached to any contra-recibo.
                                string qSueltas = @"
                                SELECT doc.Folio as folioFactura, ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) as montoFactura, b.OfficialName as cliente, doc.DateDocument as fecha
                                FROM docDocument doc WITH(NOLOCK)
                                INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON doc.BusinessEntityID = b.BusinessEntityID
                                WHERE doc.BusinessEntityID = @IdCliente AND doc.DocumentTypeID = 5 AND doc.CancelledOn IS NULL AND doc.Balance > 0.01
                                  AND NOT EXISTS (SELECT 1 FROM ECP_DetalleFacturas df WITH(NOLOCK) WHERE df.Folio = doc.Folio)";

                                var sueltas = await db.QueryAsync<dynamic>(qSueltas, new { IdCliente = clienteSugeridoId.Value }, commandTimeout: 180);
                                // Loose invoices already named in a stored acuse are dropped in
                                // the same way as grouped ones.
                                var sueltasFiltradas = sueltas.Where(s => !foliosYaPagados.Contains(s.folioFactura.ToString())).ToList();

                                if (sueltasFiltradas.Any())
                                {
                                    // Reuses this client's "FACTURAS EMITIDAS" contra-recibo only
                                    // if no payment has been recorded against it yet.
                                    int? crVirtualId = await db.QueryFirstOrDefaultAsync<int?>(@"
                                    SELECT TOP 1 IdContraRecibo FROM ECP_ContraRecibos 
                                    WHERE BusinessEntityID = @IdCliente AND Planta = 'FACTURAS EMITIDAS'
                                    AND NOT EXISTS (SELECT 1 FROM ECP_PagosRecibidos WHERE IdContraRecibo = ECP_ContraRecibos.IdContraRecibo)", new { IdCliente = clienteSugeridoId.Value });

                                    // This INSERT runs in the proposal branch, so a new
                                    // contra-recibo row is written to the database even though no
                                    // payment is recorded by this request.
                                    if (crVirtualId == null)
                                    {
                                        crVirtualId = await db.QuerySingleAsync<int>(@"
                                        INSERT INTO ECP_ContraRecibos (BusinessEntityID, FechaCR, Planta) 
                                        VALUES (@IdCliente, GETDATE(), 'FACTURAS EMITIDAS'); 
                                        SELECT CAST(SCOPE_IDENTITY() as int);", new { IdCliente = clienteSugeridoId.Value });
                                    }

                                    decimal sumaSueltas = 0;
                                    List<FacturaMini> facturasSueltasMini = new List<FacturaMini>();
                                    foreach (var kv in sueltasFiltradas)
                                    {
                                        decimal t = Convert.ToDecimal(kv.montoFactura);
                                        sumaSueltas += t;
                                        facturasSueltasMini.Add(new FacturaMini { folio = kv.folioFactura?.ToString() ?? "", total = t });
                                    }

                                    // The loose invoices appear as one extra group with the
                                    // current time as its date, appended after the real
                                    // contra-recibos.
                                    listaCRsAgrupados.Add(new ContraReciboAgrupado
                                    {
                                        idContraRecibo = crVirtualId.Value,
                                        fechaCR = DateTime.Now,
                                        planta = "FACTURAS EMITIDAS",
                                        cliente = ((string)(sueltasFiltradas.First().cliente?.ToString() ?? "Cliente")),
                                        totalCR = sumaSueltas,
                                        facturas = facturasSueltasMini
                                    });
                                }
                            }

                            if (!listaCRsAgrupados.Any() && !clienteSugeridoId.HasValue)
                            {
                                return BadRequest("No hay facturas ni Contra Recibos pendientes.");
                            }

                            // The same field extraction is repeated in the matched branch below.
                            // Any field whose label is not found ends up as an empty string.
                            string rfc = "", rastreo = "", cuenta = "", concepto = "", fechaPago = "";
                            if(!string.IsNullOrEmpty(textoLimpio)) {
                                rfc = Regex.Match(textoLimpio, @"(?:RFC\s*Ordenante|RFC[-\s]*emisor|RFC|R\.F\.C\.)[:\s]*([A-ZÁ‘&]{3,4}\d{6}[A-Z0-9]{3})", RegexOptions.IgnoreCase).Groups[1].Value;
                                rastreo = Regex.Match(textoLimpio, @"[Rr]astreo\*?[:\s]*([A-Z0-9]+)", RegexOptions.IgnoreCase).Groups[1].Value;
                                rastreo = Regex.Replace(rastreo, @"(?i)(RFC|IMPORTE|CONCEPTO|CUENTA|BENEFICIARIO|BANCO).*$", "");
                                cuenta = Regex.Match(textoLimpio, @"(?:Cuenta\s*Cargo|Cuenta\s*Ordenante|Cuenta\s*Emisor)[:\s]*([0-9\*\s]{10,20})", RegexOptions.IgnoreCase).Groups[1].Value.Replace(" ", "");
                                concepto = Regex.Match(textoLimpio, @"Concepto(?:[:\s]*(?:de\s*pago[:\s]*)?)?([a-zA-Z0-9\s\.\,\-_]{3,40})(?:Rastreo|RFC|Importe|Referencia|$)", RegexOptions.IgnoreCase).Groups[1].Value?.Trim() ?? "";
                                fechaPago = Regex.Match(textoLimpio, @"(?:Fecha\s*y\s*hora\s*de\s*liquidaci[oó]n|Fecha\s*de\s*operaci[oó]n|Fecha\s*de\s*liquidaci[oó]n|Liquidaci[oó]n)[:\s]*([0-9]{2}[-/\s][0-9]{2}[-/\s][0-9]{2,4})", RegexOptions.IgnoreCase).Groups[1].Value;
                            }

                            // The client name comes from the first group when there is one,
                            // otherwise from the orgBusinessEntity lookup.
                            string nombreEmpresaDef = listaCRsAgrupados.Any() ? listaCRsAgrupados.First().cliente : nombreClienteReal ?? "Cliente";
                            return Ok(new {
                                exito = true,
                                montoValidado = montoEncontrado,
                                clienteId = clienteSugeridoId,
                                cliente = nombreEmpresaDef,
                                detalleContraRecibos = listaCRsAgrupados,
                                pdfData = new { rfc, rastreo, cuenta, concepto, fechaPago }
                            });
                        } catch (Exception ex) {
                            // The inner catch reports errors from the proposal building with their
                            // own message prefix, before the outer handler sees them.
                            return StatusCode(500, "Error interno en procesamiento avanzado: " + ex.Message + " - " + ex.StackTrace);
                        }
                    }

                    // The matched branch: info holds the first contra-recibo whose invoice sum
                    // fits the amount.
                    int idCR = Convert.ToInt32(info.IdContraRecibo);
                    string officialName = info.OfficialName.ToString();

                    // A contra-recibo that already has a registered payment is refused, and the
                    // existing FolioRecepcion is reported back.
                    string? foliosPagados = await db.QueryFirstOrDefaultAsync<string>("SELECT FolioRecepcion FROM ECP_PagosRecibidos WHERE IdContraRecibo = @id", new { id = idCR });
                    if (!string.IsNullOrEmpty(foliosPagados)) return BadRequest($"Ya se registró el pago con folio {foliosPagados}.");

                    string rfcPdf = "", rastreoPdf = "", cuentaPdf = "", conceptoPdf = "", fechaPagoPdf = "";
                    if(!string.IsNullOrEmpty(textoLimpio)) {
                        rfcPdf = Regex.Match(textoLimpio, @"(?:RFC\s*Ordenante|RFC[-\s]*emisor|RFC|R\.F\.C\.)[:\s]*([A-ZÁ‘&]{3,4}\d{6}[A-Z0-9]{3})", RegexOptions.IgnoreCase).Groups[1].Value;
                        string tempRastreo = Regex.Match(textoLimpio, @"[Rr]astreo\*?[:\s]*([A-Z0-9]+)", RegexOptions.IgnoreCase).Groups[1].Value;
                        // The rastreo token can run straight into the next label when the PDF has
                        // no space between them. For example, "ABC123RFC" is trimmed to "ABC123".
                        rastreoPdf = Regex.Replace(tempRastreo, @"(?i)(RFC|IMPORTE|CONCEPTO|CUENTA|BENEFICIARIO|BANCO).*$", "");
                        // Captures 10 to 20 digits, asterisks and spaces after an account label,
                        // then removes the spaces, so a masked account keeps its asterisks.
                        cuentaPdf = Regex.Match(textoLimpio, @"(?:Cuenta\s*Cargo|Cuenta\s*Ordenante|Cuenta\s*Emisor)[:\s]*([0-9\*\s]{10,20})", RegexOptions.IgnoreCase).Groups[1].Value.Replace(" ", "");
                        // Takes 3 to 40 characters after "Concepto" and stops before the next
                        // known label or the end of the text.
                        conceptoPdf = Regex.Match(textoLimpio, @"Concepto(?:[:\s]*(?:de\s*pago[:\s]*)?)?([a-zA-Z0-9\s\.\,\-_]{3,40})(?:Rastreo|RFC|Importe|Referencia|$)", RegexOptions.IgnoreCase).Groups[1].Value?.Trim();
                        fechaPagoPdf = Regex.Match(textoLimpio, @"(?:Fecha\s*y\s*hora\s*de\s*liquidaci[oó]n|Fecha\s*de\s*operaci[oó]n|Fecha\s*de\s*liquidaci[oó]n|Liquidaci[oó]n)[:\s]*([0-9]{2}[-/\s][0-9]{2}[-/\s][0-9]{2,4})", RegexOptions.IgnoreCase).Groups[1].Value;
                    }

                    string pathFinal = "(Sin Comprobante)";
                    // The PDF is archived only when a file was sent. Otherwise RutaArchivo stores
                    // the placeholder text.
                    if(archivoPdf != null) {
                        string rfcFolder = string.IsNullOrEmpty(rfcPdf) ? "S_RFC" : rfcPdf;
                        // The folder is the RFC (or S_RFC when none was found) joined to the
                        // client name, under Pagos and the current year. Every space in the full
                        // path, including the base folder, becomes an underscore.
                        string clientFolder = Path.Combine(_rutaDocumentosXml, "Pagos", rfcFolder + "_" + officialName, DateTime.Now.Year.ToString()).Replace(" ", "_");
                        if (!Directory.Exists(clientFolder)) Directory.CreateDirectory(clientFolder);

                        // Named REC-yyyyMMdd-idCR, matching FolioRecepcion. FileMode.Create
                        // overwrites a file with the same name.
                        string newName = $"REC-{DateTime.Now:yyyyMMdd}-{idCR}";
                        pathFinal = Path.Combine(clientFolder, newName + ".pdf");

                        using (var stream = new FileStream(pathFinal, FileMode.Create)) 
                        {
                            await archivoPdf.CopyToAsync(stream);
                        }
                    }

                    DateTime? fechaOperacion = null;
                    // A manual date takes precedence over the PDF. If the manual date fails to
                    // parse, fechaOperacion stays null and the PDF date is not tried.
                    if (!string.IsNullOrEmpty(fechaPagoManual))
                    {
                        if (DateTime.TryParse(fechaPagoManual, out var fm)) fechaOperacion = fm;
                    }
                    else if (!string.IsNullOrEmpty(fechaPagoPdf))
                    {
                        var matchFecha = Regex.Match(fechaPagoPdf, @"(\d{2})[-/\s](\d{2})[-/\s](\d{2,4})");
                        if (matchFecha.Success)
                        {
                            // Reorders a day-month-year capture into year-month-day before
                            // parsing, so a dd/MM/yyyy value becomes yyyy-MM-dd.
                            string fStr = $"{matchFecha.Groups[3].Value}-{matchFecha.Groups[2].Value}-{matchFecha.Groups[1].Value}";
                            if (DateTime.TryParse(fStr, out var fp)) fechaOperacion = fp;
                        }
                    }

                    string folioRec = $"REC-{DateTime.Now:yyyyMMdd}-{idCR}";

                    // For each folio on the contra-recibo, picks one document: those with a SAT
                    // UUID first, then the highest Total, then the newest DocumentID. These rows
                    // become the acuse detalles.
                    var facturasDB = await db.QueryAsync<dynamic>(@"SELECT df.Folio as folio, doc.Total as total FROM ECP_DetalleFacturas df 
                        CROSS APPLY (SELECT TOP 1 doc.Total FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID 
                        WHERE doc.Folio = df.Folio AND doc.CancelledOn IS NULL AND doc.DocumentTypeID = 5 
                        ORDER BY CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC, doc.Total DESC, doc.DocumentID DESC) doc 
                        WHERE df.IdContraRecibo = @id", new { id = idCR });

                    // Generar Acuse
                    var acuse = new { 
                        folioRecepcion = folioRec,
                        idContraRecibo = idCR,
                        montoTotal = montoEncontrado,
                        cliente = officialName,
                        detalles = facturasDB.Select(x => (IDictionary<string, object>)x).ToList(),
                        pdfData = new { rfc = rfcPdf, rastreo = rastreoPdf, cuenta = cuentaPdf, concepto = conceptoPdf, fechaPago = fechaPagoPdf },
                        isReconciled = false
                    };

                    // The user name falls back from the given-name claim to Identity.Name, and
                    // then to "Admin".
                    var usr = User?.Claims?.FirstOrDefault(c => c.Type == "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/givenname")?.Value ?? User?.Identity?.Name ?? "Admin";
                    
                    // The serialised acuse goes into JSON_Acuse. Its detalles folios are what the
                    // proposal branch reads to exclude paid invoices.
                    await db.ExecuteAsync(@"INSERT INTO ECP_PagosRecibidos (IdContraRecibo, FolioRecepcion, MontoValidado, RutaArchivo, JSON_Acuse, Usuario, Empresa, FechaPago) 
                    VALUES (@id, @folio, @monto, @ruta, @json, @usr, 'ZALSAZO', @fechaOp)", 
                    new { id = idCR, folio = folioRec, monto = montoEncontrado, ruta = pathFinal, json = System.Text.Json.JsonSerializer.Serialize(acuse), usr, fechaOp = fechaOperacion });

                    // The response is the acuse object itself, the same data that was just stored.
                    return Ok(acuse);
                }
            }
            catch (Exception ex) { return StatusCode(500, "Error crítico en SubirComprobantePago: " + ex.Message + " || " + ex.StackTrace); }
        }
    }
}
