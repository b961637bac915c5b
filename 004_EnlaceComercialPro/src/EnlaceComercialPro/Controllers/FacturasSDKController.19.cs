using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using System.Text.Json;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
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
    }
}
