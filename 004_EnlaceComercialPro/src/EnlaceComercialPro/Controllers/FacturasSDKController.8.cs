/*
 * Handles a POST to "actualizar" that partially edits an existing invoice document and its CFDI
 * 4.0 data, all inside one SQL transaction. It validates documentId and probes INFORMATION_SCHEMA
 * to learn which optional columns and tables exist. It then updates the docDocument header only
 * for fields present in the payload, inserts or updates the docDocumentCFD row, and upserts the
 * receiver's fiscal regime into docDocumentCFDiSAT. When a non-empty productos array arrives, it
 * replaces every existing line and its dependent rows and recomputes the document totals. Some
 * secondary steps log an error and continue, while failures in the header update, the CFD insert
 * or a line insert roll everything back and return 500.
 */
using System.Data;
using System.Text.Json;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Configuration;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// CRUD liviano del timbrado CFDI 4.0 para SDK.
/// </summary>
public partial class FacturasSDKController : ControllerBase
{
    /// <summary>
    /// Actualiza campos del CFDI 4.0 para una factura existente.
    /// Payload (todos los campos opcionales):
    ///   {
    ///     "documentId": 123,               // OBLIGATORIO
    ///     "fechaDocumento": "2026-04-26",  // YYYY-MM-DD
    ///     "titulo": "...",
    ///     "clienteId": 5,
    ///     "vendedorId": 2,
    ///     "almacenId": 1,
    ///     "condicionPago": "8",            // PaymentTermID
    ///     "moneda": "MXN",                 // CurrencyID por codigo
    ///     "tipoCambio": 19.5,
    ///     "metodoPago": "PPD",             // CFD: MetodoPago
    ///     "formaPago": "99",               // CFD: FormaPago
    ///     "usoCfdi": "G03",                // CFD: UsoCFDI
    ///     "regimenReceptor": "612",        // CFD: RegimenFiscalReceptor
    ///     "exportacion": "01"              // CFD: Exportacion
    ///   }
    /// </summary>
    [HttpPost("actualizar")]
    public async Task<IActionResult> Actualizar([FromBody] JsonElement request)
    {
        // 1) documentId requerido
        if (!request.TryGetProperty("documentId", out JsonElement idEl))
            return BadRequest(new { success = false, message = "Falta documentId en el payload." });

        // docId is declared outside the try so that the outer catch near the end can still log it.
        long docId;
        // GetInt64 throws when documentId is a JSON string such as "123", a fraction, or too large
        // for a long, so all of those cases get a 400 here.
        try { docId = idEl.GetInt64(); }
        catch { return BadRequest(new { success = false, message = "documentId invalido." }); }
        // Zero and negative IDs are rejected before any connection is opened.
        if (docId <= 0) return BadRequest(new { success = false, message = "documentId debe ser > 0." });

        // Helpers locales para leer del payload
        string? GetText(string p) => request.TryGetProperty(p, out var v) && v.ValueKind != JsonValueKind.Null ? v.ToString() : null;
        // Returns null for a missing key, JSON null, unparseable text, zero or a negative number,
        // so for example "clienteId": -3 counts as not sent. Because GetText yields the raw text
        // of a JSON number, both 5 and "5" parse to 5.
        long? GetLong(string p) { var s = GetText(p); return long.TryParse(s, out var n) && n > 0 ? n : null; }
        // Parses with the invariant culture and NumberStyles.Any, so "19.5" becomes 19.5 whatever
        // the server locale. Text that fails to parse becomes null and is then treated as not
        // sent.
        decimal? GetDecimal(string p) { var s = GetText(p); return decimal.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var n) ? n : null; }

        // One connection and one transaction cover the whole request, and every query below passes
        // tx so that all of its writes commit or roll back together.
        using var db = new SqlConnection(_connectionString);
        await db.OpenAsync();
        using var tx = await db.BeginTransactionAsync();
        try
        {
            // 2) Detectar columnas opcionales de docDocumentCFD (varia por version)
            var cfdColsOriginal = (await db.QueryAsync<string>(
                "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='docDocumentCFD'", transaction: tx)).ToHashSet(StringComparer.OrdinalIgnoreCase);
            // These flags decide which column names the CFD insert and update may use.
            // hasDomicilio is only echoed back in the response.
            bool hasUsoCFDI       = cfdColsOriginal.Contains("UsoCFDI");
            bool hasReceptorUso   = cfdColsOriginal.Contains("ReceptorUsoCFDI");
            bool hasRegimen       = cfdColsOriginal.Contains("RegimenFiscalReceptor");
            bool hasDomicilio     = cfdColsOriginal.Contains("DomicilioFiscalReceptor");
            bool hasExportacion   = cfdColsOriginal.Contains("Exportacion");

            // 3) Update parcial de docDocument SOLO para los campos enviados
            var setsDoc = new List<string>();
            // The "id" parameter is always present, so the WHERE clause of the header UPDATE can
            // bind even when only one SET fragment is added.
            var pDoc = new DynamicParameters();
            pDoc.Add("id", docId);

            // DateTime.TryParse uses the current culture, but the ISO year-month-day form parses
            // in common cultures. Text that does not parse is ignored rather than rejected.
            if (GetText("fechaDocumento") is { } fchStr && DateTime.TryParse(fchStr, out var fch))
            { setsDoc.Add("DateDocument = @fecha"); pDoc.Add("fecha", fch); }

            // An empty string still counts as sent here and clears Title, because GetText returns
            // "" rather than null for "".
            if (GetText("titulo") is { } ttl)
            { setsDoc.Add("Title = @titulo"); pDoc.Add("titulo", ttl); }

            // The extra > 0 test repeats what GetLong already guarantees, so a zero or negative ID
            // never reaches the SET list.
            if (GetLong("clienteId") is { } cli && cli > 0)
            { setsDoc.Add("BusinessEntityID = @cli"); pDoc.Add("cli", cli); }

            if (GetLong("vendedorId") is { } vend && vend > 0)
            { setsDoc.Add("SalesRepContactID = @vend"); pDoc.Add("vend", vend); }

            if (GetLong("almacenId") is { } alm && alm > 0)
            { setsDoc.Add("DepotID = @alm"); pDoc.Add("alm", alm); }

            // "paymentTermId" takes priority. "condicionPago" is read only when the first key is
            // absent or invalid, for example { "condicionPago": "8" } sets PaymentTermID = 8.
            long? paymentTermId = GetLong("paymentTermId");
            if (paymentTermId == null && long.TryParse(GetText("condicionPago"), out var pt) && pt > 0) paymentTermId = pt;
            if (paymentTermId is > 0)
            { setsDoc.Add("PaymentTermID = @pt"); pDoc.Add("pt", paymentTermId.Value); }

            // Remembered so that reinserted lines use the same currency as the header when the
            // payload changes it.
            long? requestedMonedaId = null;
            if (GetText("moneda") is { } moneda && !string.IsNullOrWhiteSpace(moneda))
            {
                // Buscar el ID de la moneda por codigo o nombre
                long? monedaId = null;
                // Matches on either code or name. Any query error is swallowed so that the fixed
                // mapping below can still resolve common codes.
                try { monedaId = await db.QueryFirstOrDefaultAsync<long?>(
                    "SELECT TOP 1 CurrencyID FROM engCurrency WHERE CurrencyCode = @code OR CurrencyName = @code", new { code = moneda }, transaction: tx); }
                catch { }
                // The fallback applies only when the lookup found nothing usable. The match
                // ignores case, so "usd" maps to 2 and an unknown code leaves CurrencyID
                // untouched.
                if (monedaId is null or <= 0)
                {
                    // Fallback hardcoded mas comunes
                    monedaId = moneda.ToUpperInvariant() switch {
                        "MXN" or "PESO" or "PESO MEXICANO" => 3,
                        "USD" or "DOLAR" or "DÓLAR"        => 2,
                        "EUR" or "EURO"                    => 1,
                        _ => null
                    };
                }
                // CurrencyID is updated only when some ID was resolved, so an unrecognised moneda
                // changes neither the header nor requestedMonedaId.
                if (monedaId is > 0) { setsDoc.Add("CurrencyID = @moneda"); pDoc.Add("moneda", monedaId.Value); requestedMonedaId = monedaId; }
            }

            // The same rate goes to both Rate and CommercialRate through one shared @tc parameter.
            // Zero, negative or unparseable values are ignored.
            if (GetDecimal("tipoCambio") is decimal tc2 && tc2 > 0)
            { setsDoc.Add("Rate = @tc"); setsDoc.Add("CommercialRate = @tc"); pDoc.Add("tc", tc2); }

            // The existence check comes after the lookups, which only read, and before the first
            // write. The rollback therefore undoes nothing and the caller gets 404.
            if (await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM docDocument WHERE DocumentID = @id", new { id = docId }, transaction: tx) == 0)
            {
                // The transaction is ended explicitly here because the method returns before
                // reaching the commit or the outer catch.
                await tx.RollbackAsync();
                // Returned inside the try, so the outer catch does not turn a missing document
                // into a 500.
                return NotFound(new { success = false, message = "Documento no encontrado." });
            }

            // Reported back to the caller as the number of header rows changed.
            int rowsDoc = 0;
            // rowsDoc stays 0 when no header field was sent. That case does not stop the method.
            if (setsDoc.Count > 0)
            {
                // The SET list is built only from the fixed column fragments above, and every
                // value goes through pDoc parameters, for example "UPDATE docDocument SET Title =
                // @titulo, Rate = @tc, CommercialRate = @tc WHERE DocumentID = @id".
                var sql = "UPDATE docDocument SET " + string.Join(", ", setsDoc) + " WHERE DocumentID = @id";
                // This call has no local try, so a failure here goes to the outer catch, which
                // rolls back and returns 500.
                rowsDoc = await db.ExecuteAsync(sql, pDoc, transaction: tx);
            }

            // SIEMPRE intentar el UPSERT del CFDI (separado del UPDATE de docDocument)
            int rowsCfd = 0;
            // Chooses the branch: with no CFD row for the document, a full row is inserted with
            // defaults; otherwise only the payload fields present are updated.
            if (await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM docDocumentCFD WHERE DocumentID = @id", new { id = docId }, transaction: tx) == 0)
            {
                // Si no existe la fila, traer los datos del cliente para defaults razonables
                var cliData = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                        SELECT cust.MetodoPago, cust.FormaPago, cust.ReceptorUsoCFDI,
                               be.BusinessEntityKey AS RfcCliente
                        FROM orgCustomer cust WITH(NOLOCK)
                        LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = cust.BusinessEntityID
                        WHERE cust.BusinessEntityID = (SELECT BusinessEntityID FROM docDocument WHERE DocumentID = @id)",
                    new { id = docId }, transaction: tx);

                // Precedence is payload value, then the customer's stored value, then a literal.
                // For example, with no metodoPago in the payload and a customer MetodoPago of
                // NULL, the result is "PPD".
                string defaultMetodoPago = GetText("metodoPago") ?? (string?)cliData?.MetodoPago ?? "PPD";
                // Same precedence as metodoPago: payload, then the customer's FormaPago, then
                // "99".
                string defaultFormaPago  = GetText("formaPago")  ?? (string?)cliData?.FormaPago  ?? "99";
                // An empty result here is resolved from the RFC just below.
                string defaultUsoCfdi    = GetText("usoCfdi")    ?? (string?)cliData?.ReceptorUsoCFDI ?? "";
                // When the document has no customer row, cliData is null and the RFC inserted is
                // "".
                string defaultRfc        = (string?)cliData?.RfcCliente ?? "";

                // Mapear uso CFDI desde RFC si no se pasó explícito
                if (string.IsNullOrEmpty(defaultUsoCfdi))
                {
                    // The RFC comparison ignores case. The two generic RFC values get "S01" and
                    // every other RFC, including an empty one, gets "G03".
                    defaultUsoCfdi = string.Equals(defaultRfc, "XAXX010101000", StringComparison.OrdinalIgnoreCase) || string.Equals(defaultRfc, "XEXX010101000", StringComparison.OrdinalIgnoreCase)
                        ? "S01" : "G03";
                }

                // Régimen receptor: inferir para RFC genérico si no se pasó.
                string defaultRegimen = GetText("regimenReceptor") ?? "";
                // Exportacion defaults to "01" only on this insert path. The update path never
                // writes a default.
                string defaultExport  = GetText("exportacion") ?? "01";
                // An explicit regimenReceptor always wins. Otherwise only the generic RFCs get
                // "616", and any other RFC leaves the regime empty so that the column is omitted
                // below.
                if (string.IsNullOrEmpty(defaultRegimen))
                {
                    if (string.Equals(defaultRfc, "XAXX010101000", StringComparison.OrdinalIgnoreCase) || string.Equals(defaultRfc, "XEXX010101000", StringComparison.OrdinalIgnoreCase)) defaultRegimen = "616";
                }

                // insCols and insParam are parallel lists whose entries must stay at matching
                // positions. FinancialOperationID, Anexo20Ver and TipoComprobanteID are written as
                // inline literals rather than parameters.
                var insCols  = new List<string> { "DocumentID", "FinancialOperationID", "RFC", "MetodoPago", "FormaPago", "Anexo20Ver", "TipoComprobanteID" };
                // The literals 0, '4.0' and 1 line up with FinancialOperationID, Anexo20Ver and
                // TipoComprobanteID in insCols.
                var insParam = new List<string> { "@id", "0", "@rfc", "@mp", "@fp", "'4.0'", "1" };
                // pIns holds only the values that use @ placeholders. The literal entries in
                // insParam need no parameter.
                var pIns = new DynamicParameters();
                pIns.Add("id", docId);
                pIns.Add("rfc", defaultRfc);
                pIns.Add("mp", defaultMetodoPago);
                pIns.Add("fp", defaultFormaPago);

                // When both column names exist, ReceptorUsoCFDI is used and UsoCFDI is left unset.
                // When neither exists, no usage value is stored.
                if (hasReceptorUso)   { insCols.Add("ReceptorUsoCFDI");       insParam.Add("@uso");    pIns.Add("uso",  defaultUsoCfdi); }
                else if (hasUsoCFDI)  { insCols.Add("UsoCFDI");               insParam.Add("@uso");    pIns.Add("uso",  defaultUsoCfdi); }
                // The regime column is added only when the table has it and a value was resolved,
                // so an empty regime leaves the column to the table's default.
                if (hasRegimen && !string.IsNullOrEmpty(defaultRegimen)) { insCols.Add("RegimenFiscalReceptor"); insParam.Add("@reg"); pIns.Add("reg", defaultRegimen); }
                // Exportacion is always written when the column exists, using "01" unless the
                // payload gave a value.
                if (hasExportacion)   { insCols.Add("Exportacion");           insParam.Add("@exp");    pIns.Add("exp",  defaultExport); }
                // DomicilioFiscalReceptor NO se llena aquí.

                var insSqlCfd = $"INSERT INTO docDocumentCFD ({string.Join(", ", insCols)}) VALUES ({string.Join(", ", insParam)})";
                try
                {
                    // rowsCfd becomes 1 on success and is returned to the caller as
                    // docDocumentCFD.
                    rowsCfd = await db.ExecuteAsync(insSqlCfd, pIns, transaction: tx);
                    _logger.LogInformation("INSERT docDocumentCFD creado para doc {Id} (no existia fila)", docId);
                }
                catch (Exception exCfdIns)
                {
                    // The error is logged and rethrown so that the outer catch rolls back the
                    // header changes as well.
                    _logger.LogError(exCfdIns, "INSERT docDocumentCFD fallo doc {Id}: {Err}", docId, exCfdIns.Message);
                    throw;
                }
            }
            else
            {
                // UPDATE
                var cfdSets = new List<string>();
                // Like the header update, this always binds @id and adds SET fragments only for
                // keys present in the payload.
                var pCfd = new DynamicParameters();
                pCfd.Add("id", docId);

                // An empty string counts as sent and overwrites MetodoPago with "". Only a missing
                // key or JSON null leaves the column unchanged.
                if (GetText("metodoPago") is { } mp)      { cfdSets.Add("MetodoPago = @mp"); pCfd.Add("mp", mp); }
                // Same rule as MetodoPago: "" overwrites FormaPago, while a missing key or JSON
                // null leaves it unchanged.
                if (GetText("formaPago")  is { } fp)      { cfdSets.Add("FormaPago = @fp"); pCfd.Add("fp", fp); }
                // Usar el nombre de columna que realmente existe en la tabla
                if (GetText("usoCfdi") is { } uso)
                {
                    // This mirrors the insert: ReceptorUsoCFDI takes priority, and if neither
                    // column exists the sent usoCfdi is ignored.
                    if (hasReceptorUso)      { cfdSets.Add("ReceptorUsoCFDI = @uso");       pCfd.Add("uso", uso); }
                    else if (hasUsoCFDI)     { cfdSets.Add("UsoCFDI = @uso");               pCfd.Add("uso", uso); }
                }
                // Values for columns this schema lacks are silently dropped instead of producing
                // invalid SQL.
                if (GetText("regimenReceptor") is { } rg && hasRegimen)
                { cfdSets.Add("RegimenFiscalReceptor = @reg"); pCfd.Add("reg", rg); }
                // As with the regime, exportacion is ignored when the column does not exist.
                if (GetText("exportacion") is { } ex && hasExportacion)
                { cfdSets.Add("Exportacion = @exp");          pCfd.Add("exp", ex); }

                // With nothing to change, no UPDATE runs and rowsCfd stays 0.
                if (cfdSets.Count > 0)
                {
                    // As with the header, only fixed column fragments are joined, and every value
                    // is bound through pCfd.
                    var sqlCfd = "UPDATE docDocumentCFD SET " + string.Join(", ", cfdSets) + " WHERE DocumentID = @id";
                    // Unlike the insert, an update failure is only logged as a warning. Processing
                    // continues and rowsCfd stays 0.
                    try { rowsCfd = await db.ExecuteAsync(sqlCfd, pCfd, transaction: tx); }
                    catch (Exception exCfdUpd)
                    {
                        // The method keeps going after this warning, so the response can report
                        // docDocumentCFD = 0 together with success = true.
                        _logger.LogWarning(exCfdUpd, "UPDATE docDocumentCFD fallo parcial doc {Id} (continua sin abortar)", docId);
                    }
                }
            }

            // 3d) Fix defensivo: si docDocumentCFD.RFC quedo vacio, copiarlo del cliente.
            try
            {
                // Runs after both the header update and the CFD branch, so it copies the RFC of
                // the customer now on the document, including one just set through clienteId. It
                // changes nothing when the RFC is already filled or the entity key is empty.
                await db.ExecuteAsync(@"
                        UPDATE cfd SET cfd.RFC = be.BusinessEntityKey
                        FROM docDocumentCFD cfd
                        INNER JOIN docDocument d ON d.DocumentID = cfd.DocumentID
                        INNER JOIN orgBusinessEntity be ON be.BusinessEntityID = d.BusinessEntityID
                        WHERE cfd.DocumentID = @id
                          AND (cfd.RFC IS NULL OR CAST(cfd.RFC AS NVARCHAR) = '')
                          AND be.BusinessEntityKey IS NOT NULL
                          AND be.BusinessEntityKey <> ''", new { id = docId }, transaction: tx);
            }
            catch (Exception exRfc) { _logger.LogDebug(exRfc, "Fix RFC vacio fallo doc {Id} (no fatal)", docId); }

            // 3b) UPSERT del régimen fiscal del receptor en docDocumentCFDiSAT.
            try
            {
                // The first of the three alias keys that is present and not JSON null wins. A
                // present empty string stops the chain at "" and then falls through to the RFC
                // inference below.
                string regPayload = GetText("regimenReceptor") ?? GetText("regimenFiscal") ?? GetText("regimenFiscalReceptor") ?? "";
                // Fallback: inferir por RFC si no se pasó régimen
                if (string.IsNullOrEmpty(regPayload))
                {
                    // The regime inference reads the RFC from the document's customer directly
                    // rather than reusing the CFD row.
                    var rfcRow = await db.QueryFirstOrDefaultAsync<string?>(@"
                            SELECT be.BusinessEntityKey
                            FROM docDocument d WITH(NOLOCK)
                            INNER JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = d.BusinessEntityID
                            WHERE d.DocumentID = @id", new { id = docId }, transaction: tx);
                    // A missing customer gives "". Trimming before the length checks means stray
                    // padding does not change the inferred class.
                    var rfcTrim = (rfcRow ?? "").Trim();
                    // The generic RFCs give "616". Otherwise a 13-character RFC gives "612" and a
                    // 12-character one gives "601", and any other length leaves regPayload empty
                    // so that nothing is written.
                    if (string.Equals(rfcTrim, "XAXX010101000", StringComparison.OrdinalIgnoreCase) || string.Equals(rfcTrim, "XEXX010101000", StringComparison.OrdinalIgnoreCase)) regPayload = "616";
                    else if (rfcTrim.Length == 13) regPayload = "612";   // persona física genérica
                    else if (rfcTrim.Length == 12) regPayload = "601";   // persona moral genérica
                }
                // Without a regime from the payload or the inference, docDocumentCFDiSAT is left
                // untouched.
                if (!string.IsNullOrEmpty(regPayload))
                {
                    // ExecuteScalar returns null when the table is missing, which skips the whole
                    // upsert without throwing.
                    var sat = await db.ExecuteScalarAsync<int?>("SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='docDocumentCFDiSAT'", transaction: tx);
                    if (sat.HasValue)
                    {
                        // Column names are compared case-insensitively, as in the docDocumentCFD
                        // probe.
                        var satCols = (await db.QueryAsync<string>(
                            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='docDocumentCFDiSAT'",
                            transaction: tx)).ToHashSet(StringComparer.OrdinalIgnoreCase);
                        // Both columns are required because the INSERT and UPDATE below reference
                        // exactly these two.
                        if (satCols.Contains("RegimenFiscalReceptor") && satCols.Contains("DocumentID"))
                        {
                            // UPSERT seguro: insert si NO existe; update si existe.
                            var existe = await db.ExecuteScalarAsync<int>(
                                "SELECT COUNT(*) FROM docDocumentCFDiSAT WHERE DocumentID = @id",
                                new { id = docId }, transaction: tx);
                            // The count chooses between inserting a new row and updating the
                            // existing one for this document.
                            if (existe == 0)
                            {
                                // cols and vals are parallel lists, like the ones used for the
                                // docDocumentCFD insert.
                                var cols  = new List<string> { "DocumentID", "RegimenFiscalReceptor" };
                                var vals  = new List<string> { "@id", "@reg" };
                                // pSat binds the two placeholders listed in vals.
                                var pSat = new DynamicParameters();
                                pSat.Add("id", docId); pSat.Add("reg", regPayload);
                                // Only DocumentID and RegimenFiscalReceptor are supplied, so every
                                // other column takes its table default.
                                var sqlIns = $"INSERT INTO docDocumentCFDiSAT ({string.Join(", ", cols)}) VALUES ({string.Join(", ", vals)})";
                                // Any error here, or anywhere in this block, is caught below and
                                // logged as a non-fatal warning.
                                await db.ExecuteAsync(sqlIns, pSat, transaction: tx);
                                // Logs the regime that was actually stored, whether it came from
                                // the payload or was inferred.
                                _logger.LogInformation("INSERT docDocumentCFDiSAT creado para doc {Id} regimen={Reg}", docId, regPayload);
                            }
                            else
                            {
                                // Update sin tocar el IDENTITY
                                var sqlUpd = "UPDATE docDocumentCFDiSAT SET RegimenFiscalReceptor = @reg WHERE DocumentID = @id";
                                // If several rows share the DocumentID, all of them receive the
                                // same regime.
                                await db.ExecuteAsync(sqlUpd, new { id = docId, reg = regPayload }, transaction: tx);
                                // Logs the regime written by the update, matching the insert
                                // branch.
                                _logger.LogInformation("UPDATE docDocumentCFDiSAT doc {Id} regimen={Reg}", docId, regPayload);
                            }
                        }
                    }
                }
            }
            catch (Exception exSat)
            {
                // No falla todo: si la tabla no existe o las columnas no calzan, continuamos sin bloquear.
                _logger.LogWarning(exSat, "UPSERT docDocumentCFDiSAT fallo doc {Id} (no fatal, intentaremos timbrar igual)", docId);
            }

            // 3c) Asegurar que docDocument tenga los IDs de emisor (Header del XML)
            try
            {
                // Runs only when OwnedBusinessEntityID is NULL or 0, and then sets it to an owned
                // entity (IsOwned = 1). DocRecipientID is replaced only when it is NULL or 0, so a
                // recipient that is already set is kept.
                await db.ExecuteAsync(@"
                        UPDATE docDocument SET
                            OwnedBusinessEntityID = (SELECT TOP 1 BusinessEntityID FROM orgBusinessEntity WHERE IsOwned = 1),
                            DocRecipientID = COALESCE(NULLIF(DocRecipientID, 0), (SELECT TOP 1 BusinessEntityID FROM orgBusinessEntity WHERE IsOwned = 1))
                        WHERE DocumentID = @id
                          AND (OwnedBusinessEntityID IS NULL OR OwnedBusinessEntityID = 0)",
                    new { id = docId }, transaction: tx);
            }
            catch (Exception exOw) { _logger.LogWarning(exOw, "Fix OwnedBusinessEntityID fallo doc {Id}", docId); }

            // 4) REEMPLAZO TOTAL de partidas si vienen productos[]
            int rowsItemsDeleted = 0;
            // rowsItemsInserted counts only the lines actually written, so it can be lower than
            // the array length when lines are skipped.
            int rowsItemsInserted = 0;
            // rowsSatInserted counts both inserts and updates of the per-line SAT complement.
            int rowsSatInserted = 0;

            // The lines are replaced only for a non-empty array. An absent key, a non-array value
            // or [] leaves the existing lines intact.
            bool partidasRecibidas = request.TryGetProperty("productos", out var prods)
                                     && prods.ValueKind == JsonValueKind.Array
                                     && prods.GetArrayLength() > 0;
            // The table probe always runs, even with no productos, so its result can be reported
            // in the response's schemas block.
            bool tieneItemCFDiSAT = false;
            try
            {
                // ExecuteScalar returns null when the table is missing. Any error here is also
                // treated as the table being absent.
                tieneItemCFDiSAT = (await db.ExecuteScalarAsync<int?>(
                    "SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='docDocumentItemCFDiSAT'", transaction: tx)).HasValue;
            }
            catch { tieneItemCFDiSAT = false; }

            // Everything in this block runs only when productos replaces the document's lines.
            if (partidasRecibidas)
            {
                // Borrar items actuales + complementos dependientes
                if (tieneItemCFDiSAT)
                {
                    // This delete must run before docDocumentItem is emptied, because it finds its
                    // rows through the item IDs still present there.
                    try
                    {
                        // A failure is only logged, so the old complement rows may remain while
                        // the item delete below still runs.
                        await db.ExecuteAsync(@"
                                DELETE FROM docDocumentItemCFDiSAT
                                WHERE ItemID IN (SELECT DocumentItemID FROM docDocumentItem WHERE DocumentID = @id)",
                            new { id = docId }, transaction: tx);
                    }
                    catch (Exception exDelSat) { _logger.LogWarning(exDelSat, "DELETE docDocumentItemCFDiSAT fallo doc {Id}", docId); }
                }
                // Borrar tablas secundarias tambien
                foreach (var sec in new[] { "docDocumentItemTax", "docDocumentItemDiscount", "docDocumentItemRetention" })
                {
                    // The table names come from the fixed array just above and are interpolated
                    // into the SQL. A missing table throws and is skipped without logging.
                    try
                    {
                        // Each secondary table is keyed by DocumentItemID and selected through the
                        // current lines, so all three deletes must come before the delete of
                        // docDocumentItem.
                        await db.ExecuteAsync($@"
                                DELETE FROM {sec}
                                WHERE DocumentItemID IN (SELECT DocumentItemID FROM docDocumentItem WHERE DocumentID = @id)",
                            new { id = docId }, transaction: tx);
                    }
                    catch { /* tabla puede no existir en esta version SDK */ }
                }
                // Any error here is not caught locally and aborts the whole request through the
                // outer catch.
                rowsItemsDeleted = await db.ExecuteAsync(
                    "DELETE FROM docDocumentItem WHERE DocumentID = @id", new { id = docId }, transaction: tx);

                // Resolver moneda: si el payload trajo moneda la usamos, sino la del doc actual
                long effectiveCurrencyId;
                // Precedence is the currency resolved from the payload, then the document's stored
                // CurrencyID, then 3.
                if (requestedMonedaId is > 0) effectiveCurrencyId = requestedMonedaId.Value;
                else
                {
                    // This read sees the header row as updated earlier in the same transaction.
                    var curDoc = await db.QueryFirstOrDefaultAsync<long?>(
                        "SELECT CurrencyID FROM docDocument WHERE DocumentID = @id", new { id = docId }, transaction: tx);
                    // The stored currency is used when it is above 0. A NULL or non-positive
                    // CurrencyID falls back to 3, for example a stored 0 gives 3.
                    effectiveCurrencyId = curDoc.HasValue && curDoc.Value > 0 ? curDoc.Value : 3; // 3 = MXN por defecto en SDK
                }

                // Reinsertar cada partida del payload
                decimal subTotalCalc = 0, totalTaxCalc = 0, totalDiscountCalc = 0;
                // lineNum advances only after a line is written, so skipped lines leave no gap:
                // with lines A, B (unresolvable) and C, A gets 1 and C gets 2.
                int lineNum = 1;
                foreach (var p in prods.EnumerateArray())
                {
                    // 0 means "no product ID yet", and the clave lookup below tries to resolve it.
                    long prodId = 0;
                    // Accepts a number or numeric text. Text that does not parse leaves prodId at
                    // 0, because TryParse writes 0 on failure.
                    if (p.TryGetProperty("productoId", out var pid) && pid.ValueKind != JsonValueKind.Null)
                        long.TryParse(pid.ToString(), out prodId);
                    // GetString throws for a JSON number or boolean, which fails the whole request
                    // through the outer catch. A missing key or JSON null gives "".
                    string clave = p.TryGetProperty("clave", out var pc) ? (pc.GetString() ?? "") : "";
                    // Same rule as clave: a missing key or JSON null gives "", and a non-string
                    // value throws.
                    string desc  = p.TryGetProperty("descripcion", out var pd) ? (pd.GetString() ?? "") : "";
                    // cantidad is 1 only when the key is absent. A present but unparseable value
                    // becomes 0, because TryParse writes 0 when it fails.
                    decimal cantidad = 1m;
                    // Parsing uses the invariant culture, so decimal quantities must use a dot,
                    // for example "2.5".
                    if (p.TryGetProperty("cantidad", out var pcant)) decimal.TryParse(pcant.ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out cantidad);
                    // A missing or unparseable precio becomes 0.
                    decimal precio   = p.TryGetProperty("precio",   out var pp)   && decimal.TryParse(pp.ToString(),   System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var pr) ? pr : 0m;
                    // descuento is an amount that is subtracted from the line total, not a
                    // percentage. Missing or invalid values become 0.
                    decimal descuento= p.TryGetProperty("descuento",out var pdesc)&& decimal.TryParse(pdesc.ToString(),System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var ds) ? ds : 0m;
                    // These three fields default to "". An empty claveUnidad or unidad is filled
                    // from the product below.
                    string claveProdServ = p.TryGetProperty("claveProdServ", out var pps) ? (pps.GetString() ?? "") : "";
                    // Like clave, this throws for a non-string JSON value.
                    string claveUnidad   = p.TryGetProperty("claveUnidad",   out var pcu) ? (pcu.GetString() ?? "") : "";
                    // Like clave, this throws for a non-string JSON value.
                    string unidad        = p.TryGetProperty("unidad",        out var pu)  ? (pu.GetString() ?? "")  : "";
                    // A missing key or JSON null gives "02". Other invalid text is caught by the
                    // regex check below.
                    string objImp        = p.TryGetProperty("objetoImpuesto",out var poi) ? (poi.GetString() ?? "02") : "02";
                    // Validar contra el constraint: ObjetoImpuesto debe ser 01-08, default '02'.
                    if (!System.Text.RegularExpressions.Regex.IsMatch(objImp ?? "", "^0[1-8]$")) objImp = "02";
                    // tipoImpuesto selects how the line's tax rate is chosen.
                    string tipoImp = (p.TryGetProperty("tipoImpuesto", out var pti) ? (pti.GetString() ?? "") : "");

                    // taxPercOverride is a fraction such as 0.08, while ivaPerc and iepsPerc hold
                    // percentages such as 8 for the SAT complement. Null means "use the product's
                    // rate".
                    decimal? taxPercOverride = null;
                    // ivaPerc starts at 0 and is set either by the switch or from the product's
                    // rate further down.
                    decimal ivaPerc = 0m;
                    // iepsPerc stays 0 unless an IEPS line supplies a parseable rate.
                    decimal iepsPerc = 0m;
                    // The match ignores case. An unknown or empty tipoImpuesto leaves the override
                    // null.
                    switch (tipoImp.ToUpperInvariant())
                    {
                        // IVA8 gives a 0.08 tax fraction and an IVA percentage of 8.
                        case "IVA8":       taxPercOverride = 0.08m; ivaPerc = 8m; break;
                        // IVA0 and IVA_EXENTO both give a zero tax rate, so neither adds tax to
                        // the line.
                        case "IVA0":       taxPercOverride = 0m;    ivaPerc = 0m; break;
                        // Exempt lines are stored with the same zero rates as IVA0.
                        case "IVA_EXENTO": taxPercOverride = 0m;    ivaPerc = 0m; break;
                        // tasaImpuesto is read as a percentage, for example 8 gives iepsPerc 8 and
                        // a tax fraction of 0.08.
                        case "IEPS":
                            // Without a parseable tasaImpuesto, the IEPS case leaves the override
                            // null, so the product's rate applies.
                            if (p.TryGetProperty("tasaImpuesto", out var ps) && ps.ValueKind != JsonValueKind.Null
                                && decimal.TryParse(ps.ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var ie))
                            { iepsPerc = ie; taxPercOverride = ie / 100m; }
                            // Any tipoImpuesto not handled above falls through with no override.
                            break;
                    }

                    // Si productoId es 0 pero vino la clave del producto, resolver el ID
                    if (prodId == 0 && !string.IsNullOrEmpty(clave))
                    {
                        // Only runs when no ID came in and a clave is present. TOP 1 picks a
                        // single ProductID when several share the key.
                        var pidFromKey = await db.QueryFirstOrDefaultAsync<long?>(
                            "SELECT TOP 1 ProductID FROM orgProduct WHERE ProductKey = @k", new { k = clave }, transaction: tx);
                        // A key with no matching product leaves prodId at 0, and the line is
                        // skipped just below.
                        if (pidFromKey.HasValue) prodId = pidFromKey.Value;
                    }
                    // Lines without a resolvable product are dropped rather than failing the whole
                    // request.
                    if (prodId == 0)
                    {
                        // The warning records clave and descripcion so that the dropped line can
                        // be identified.
                        _logger.LogWarning("Partida sin ProductID resolvible saltada (clave='{Clave}', desc='{Desc}')", clave, desc);
                        // Skipping here also skips the lineNum increment at the end of the loop.
                        continue;
                    }

                    // Cargar defaults del producto para los campos faltantes
                    var prod = await db.QueryFirstOrDefaultAsync<dynamic>(
                        "SELECT TaxPerc, TaxTypeID, ClaveUnidad, Unit FROM orgProduct WHERE ProductID = @pid",
                        new { pid = prodId }, transaction: tx);
                    // Precedence is the tipoImpuesto override, then the product's TaxPerc, then
                    // 0.16. TaxPerc is treated as a fraction, since it is multiplied by 100 for
                    // ivaPerc.
                    decimal taxPerc = taxPercOverride ?? (prod?.TaxPerc != null ? Convert.ToDecimal(prod.TaxPerc) : 0.16m);
                    // When the product row or its TaxTypeID is missing, 14 is used.
                    int taxTypeId = prod?.TaxTypeID != null ? Convert.ToInt32(prod.TaxTypeID) : 14;
                    // A missing product row or a NULL column gives "".
                    string claveUnidadFromDb = prod?.ClaveUnidad ?? "";
                    // Same fallback as ClaveUnidad: a missing row or NULL column gives "".
                    string unitFromDb        = prod?.Unit ?? "";
                    // Without an override, the IVA percentage comes from the product's rate, for
                    // example 0.16 becomes 16.
                    if (taxPercOverride == null) ivaPerc = taxPerc * 100m;
                    // The payload's claveUnidad and unidad win, and the product's values fill only
                    // the blanks.
                    if (string.IsNullOrEmpty(claveUnidad)) claveUnidad = claveUnidadFromDb;
                    // Only an empty unidad is replaced by the product's Unit.
                    if (string.IsNullOrEmpty(unidad))      unidad      = unitFromDb;

                    // Worked example: cantidad 2, precio 100 and descuento 10 give a total of 2 ×
                    // 100 − 10 = 190.
                    decimal total = cantidad * precio - descuento;

                    // Tax is computed on the discounted total, so continuing the example at a rate
                    // of 0.16 gives 30.4.
                    decimal tax = total * taxPerc;
                    // These running sums feed the header totals recalculated after the loop.
                    subTotalCalc   += total;
                    // totalTaxCalc accumulates each line's tax, as in the 30.4 of the worked
                    // example.
                    totalTaxCalc   += tax;
                    // totalDiscountCalc accumulates each line's descuento amount.
                    totalDiscountCalc += descuento;

                    // itemId receives the new line's identity value, which keys the SAT complement
                    // row below.
                    long itemId;
                    // Any failure in this insert is rethrown below and fails the whole request.
                    try
                    {
                        // The batch inserts the line and returns its new identity through
                        // SCOPE_IDENTITY. DiscountPerc receives the descuento value as parsed.
                        var sqlIns = @"
                                INSERT INTO docDocumentItem
                                    (DocumentID, ProductID, Description, ProductKey, Quantity, UnitPrice, Total,
                                     [Date], LineNumber, TaxPerc, TaxTypeID, CurrencyID, ObjetoImpuesto, ClaveUnidad, Unit, DiscountPerc)
                                VALUES
                                    (@id, @prodId, @desc, @clave, @qty, @price, @total,
                                     GETDATE(), @line, @taxPerc, @taxTypeId, @cur, @objImp, @claveUnidad, @unidad, @descuento);
                                SELECT CAST(SCOPE_IDENTITY() AS BIGINT);";
                        // An empty descripcion falls back to clave so that Description is not left
                        // blank.
                        itemId = await db.ExecuteScalarAsync<long>(sqlIns, new {
                            id = docId,
                            prodId,
                            desc = string.IsNullOrEmpty(desc) ? clave : desc,
                            clave,
                            qty = cantidad,
                            price = precio,
                            total,
                            line = lineNum,
                            taxPerc,
                            taxTypeId,
                            cur = effectiveCurrencyId,
                            objImp,
                            claveUnidad,
                            unidad,
                            descuento
                        }, transaction: tx);
                        // Counted only after the insert succeeds.
                        rowsItemsInserted++;
                    }
                    catch (Exception exIns)
                    {
                        // The error is rethrown, so one bad line rolls back the deleted lines and
                        // every earlier change.
                        _logger.LogError(exIns, "INSERT docDocumentItem fallo doc {Id} linea {Line}", docId, lineNum);
                        throw;
                    }

                    // Complemento CFDI 4.0 (atributos timbrado SAT).
                    if (tieneItemCFDiSAT && itemId > 0)
                    {
                        // Errors in the complement are caught so that the line already inserted
                        // stays in place.
                        try
                        {
                            // IDENTITY_INSERT lets the complement row take ItemID equal to the new
                            // docDocumentItem ID. The ELSE branch updates any row that already has
                            // that ItemID.
                            var sqlInsSat = @"
                                    IF NOT EXISTS (SELECT 1 FROM docDocumentItemCFDiSAT WHERE ItemID = @itemId)
                                    BEGIN
                                        SET IDENTITY_INSERT docDocumentItemCFDiSAT ON;
                                        INSERT INTO docDocumentItemCFDiSAT
                                            (ItemID, Cantidad, Unidad, NoIdentificacion, Descripcion, ValorUnitario, Importe,
                                             IVAPerc, IEPSPerc, ProductID, ClaveProdServ, ClaveUnidad, Descuento, ObjetoImpuesto)
                                        VALUES
                                            (@itemId, @qty, @unidad, @clave, @desc, @price, @importe,
                                             @ivaPerc, @iepsPerc, @prodId, @claveProdServ, @claveUnidad, @descuento, @objImp);
                                        SET IDENTITY_INSERT docDocumentItemCFDiSAT OFF;
                                    END
                                    ELSE
                                    BEGIN
                                        UPDATE docDocumentItemCFDiSAT
                                        SET Cantidad=@qty, Unidad=@unidad, NoIdentificacion=@clave, Descripcion=@desc,
                                            ValorUnitario=@price, Importe=@importe, IVAPerc=@ivaPerc, IEPSPerc=@iepsPerc,
                                            ProductID=@prodId, ClaveProdServ=@claveProdServ, ClaveUnidad=@claveUnidad,
                                            Descuento=@descuento, ObjetoImpuesto=@objImp
                                        WHERE ItemID=@itemId;
                                    END";
                            // Importe receives the discounted line total, and desc uses the same
                            // clave fallback as the item insert.
                            await db.ExecuteAsync(sqlInsSat, new {
                                itemId,
                                qty = cantidad, unidad,
                                clave,
                                desc = string.IsNullOrEmpty(desc) ? clave : desc,
                                price = precio,
                                importe = total,
                                ivaPerc, iepsPerc,
                                prodId, claveProdServ, claveUnidad,
                                descuento, objImp
                            }, transaction: tx);
                            // Incremented for both the insert path and the update path of the
                            // batch.
                            rowsSatInserted++;
                        }
                        catch (Exception exIns)
                        {
                            // Only a warning is logged. The line stays in docDocumentItem without
                            // a complement.
                            _logger.LogWarning(exIns, "INSERT docDocumentItemCFDiSAT fallo doc {Id} item {Item}", docId, itemId);
                            // No es bloqueante: el item ya está en docDocumentItem
                        }
                    }

                    // Advances only for lines that reached this point, never for skipped ones.
                    lineNum++;
                }

                // 4b) Recalcular totales del doc (SubTotal, TotalTax, TotalDiscount, Total)
                try
                {
                    // Total is subtotal plus tax, with discounts already inside the subtotal.
                    // Continuing the example, the totals are 190 + 30.4 = 220.4. These totals are
                    // recalculated only when productos replaced the lines.
                    await db.ExecuteAsync(@"
                            UPDATE docDocument
                            SET SubTotal = @sub,
                                TotalTax = @tax,
                                TotalDiscount = @disc,
                                Total = @tot
                            WHERE DocumentID = @id",
                        new { id = docId, sub = subTotalCalc, tax = totalTaxCalc, disc = totalDiscountCalc, tot = subTotalCalc + totalTaxCalc },
                        transaction: tx);
                }
                catch (Exception exTot) { _logger.LogWarning(exTot, "Recalculo de totales fallo doc {Id}", docId); }
            }

            // Committing makes every write above permanent together, including changes whose
            // non-fatal errors were logged.
            await tx.CommitAsync();
            // The response reports the row counts of each step and the detected schema flags, so a
            // caller can see which parts actually changed.
            return Ok(new {
                success = true,
                message = "Cambios guardados.",
                documentId = docId,
                rows = new { docDocument = rowsDoc, docDocumentCFD = rowsCfd, items_deleted = rowsItemsDeleted, items_inserted = rowsItemsInserted, sat_inserted = rowsSatInserted },
                schemas = new { hasUsoCFDI, hasReceptorUso, hasRegimen, hasExportacion, hasDomicilio, tieneItemCFDiSAT }
            });
        }
        catch (Exception ex)
        {
            // Rollback errors are ignored so that the original exception is still logged and
            // reported.
            try { await tx.RollbackAsync(); } catch { }
            // Logs the exception together with the document ID checked at the start.
            _logger.LogError(ex, "Error en actualizar doc {Id}", docId);
            // The exception message is returned to the caller in the response body.
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }
}
