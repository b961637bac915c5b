using EnlaceComercialPro.Services;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    [HttpPost("{documentId:long}/clonar")]
    public async Task<IActionResult> ClonarFactura(long documentId, long? nuevoClienteId = null)
    {
        try
        {
            using var cn = new SqlConnection(_connectionString);
            await cn.OpenAsync();

            // Capturar el schema de las tablas opcionales antes de armar los SELECTs.
            var schemaCfd      = await _schemaCache.GetColumnsAsync(cn, "docDocumentCFD");
            var schemaCfdItem  = await _schemaCache.TableExistsAsync(cn, "docDocumentItemCFDiSAT");
            var schemaCurrency = await _schemaCache.TableExistsAsync(cn, "engCurrency");

            // 1. Validar que la factura original existe
            var original = await cn.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT
                        d.BusinessEntityID, d.Title, d.ModuleID, d.FolioPrefix, d.Folio, d.Comments,
                        d.SalesRepContactID, d.DepotID, d.CurrencyID, d.Rate, d.CommercialRate,
                        ISNULL(d.DiscountGlobalPerc, 0) AS DiscountGlobalPerc,
                        d.PaymentTermID, d.PaymentConditionID
                    FROM docDocument d WITH(NOLOCK)
                    WHERE d.DocumentID = @documentId AND d.DeletedOn IS NULL", new { documentId });

            // Soft-deleted documents count as missing and get 404.
            if (original == null) return NotFound(new { error = "La factura original no existe o fue eliminada." });

            // T16: resolver CurrencyID -> CurrencyKey (CHAR(3)) si la tabla engCurrency existe.
            // Sin resultado se queda en "MXN".
            string currencyKey = "MXN";
            // If the lookup fails or returns blank, the key stays "MXN", and only a debug entry is
            // logged.
            if (schemaCurrency && original.CurrencyID != null)
            {
                try
                {
                    // Convert.ToInt64 accepts whatever numeric type Dapper returns for the dynamic
                    // column.
                    long cid = Convert.ToInt64(original.CurrencyID);
                    var ck = await cn.QueryFirstOrDefaultAsync<string>(
                        "SELECT TOP 1 CurrencyKey FROM engCurrency WITH(NOLOCK) WHERE CurrencyID = @cid", new { cid });
                    if (!string.IsNullOrWhiteSpace(ck)) currencyKey = ck!;
                }
                catch (Exception ex)
                {
                    _logger.LogDebug(ex, "engCurrency lookup fallo (Clonar)");
                }
            }

            // 2. Determinar columnas opcionales leidas por el SELECT (basado en schema)
            var cfdCols = new List<string>
            {
                "MetodoPago", "FormaPago", "Anexo20Ver", "LugarExpedicion"
            };
            if (schemaCfd.Contains("ReceptorUsoCFDI")) cfdCols.Add("ReceptorUsoCFDI");
            if (schemaCfd.Contains("UsoCFDI")) cfdCols.Add("UsoCFDI");
            if (schemaCfd.Contains("RegimenFiscalReceptor")) cfdCols.Add("RegimenFiscalReceptor");
            if (schemaCfd.Contains("DomicilioFiscalReceptor")) cfdCols.Add("DomicilioFiscalReceptor");
            if (schemaCfd.Contains("Exportacion")) cfdCols.Add("Exportacion");

            dynamic? cfd = null;
            try
            {
                // Column names come only from the fixed list built above, so the concatenation
                // holds no request data.
                var sqlCfd = "SELECT " + string.Join(", ", cfdCols) + " FROM docDocumentCFD WITH(NOLOCK) WHERE DocumentID = @documentId";
                cfd = await cn.QueryFirstOrDefaultAsync<dynamic>(sqlCfd, new { documentId });
            }
            catch (Exception ex)
            {
                // When this read fails, cfd stays null and the fiscal fields fall back to customer
                // data and defaults.
                _logger.LogDebug(ex, "No se pudo leer docDocumentCFD para clonar doc {Id}", documentId);
            }

            // 3. Partidas — leer TODAS las columnas necesarias del SAT desde docDocumentItem
            //    y usar la sub-tabla SAT sólo si existe.
            string itemsSql = schemaCfdItem
                ? @"SELECT
                            di.ProductID, di.Quantity, di.UnitPrice, di.Description, di.ProductKey,
                            ISNULL(di.DiscountPerc, 0) AS DiscountPerc,
                            ISNULL(di.TaxPerc, 0) AS TaxPerc,
                            ISNULL(di.ObjetoImpuesto, '02') AS ObjetoImpuesto,
                            di.Unit, di.ClaveUnidad,
                            ISNULL(sat.ClaveProdServ, p.ClaveProdServ) AS ClaveProdServ,
                            ISNULL(sat.IVAPerc, di.TaxPerc) AS IVAPerc,
                            ISNULL(sat.IEPSPerc, 0) AS IEPSPerc,
                            ISNULL(sat.Descuento, 0) AS Descuento
                        FROM docDocumentItem di WITH(NOLOCK)
                        LEFT JOIN orgProduct p WITH(NOLOCK) ON p.ProductID = di.ProductID
                        LEFT JOIN docDocumentItemCFDiSAT sat WITH(NOLOCK) ON sat.ItemID = di.DocumentItemID
                        WHERE di.DocumentID = @documentId AND di.DeletedOn IS NULL
                        ORDER BY di.LineNumber"
                : @"SELECT
                            di.ProductID, di.Quantity, di.UnitPrice, di.Description, di.ProductKey,
                            ISNULL(di.DiscountPerc, 0) AS DiscountPerc,
                            ISNULL(di.TaxPerc, 0) AS TaxPerc,
                            ISNULL(di.ObjetoImpuesto, '02') AS ObjetoImpuesto,
                            di.Unit, di.ClaveUnidad,
                            p.ClaveProdServ AS ClaveProdServ,
                            ISNULL(di.TaxPerc, 0) AS IVAPerc,
                            0 AS IEPSPerc,
                            0 AS Descuento
                        FROM docDocumentItem di WITH(NOLOCK)
                        LEFT JOIN orgProduct p WITH(NOLOCK) ON p.ProductID = di.ProductID
                        WHERE di.DocumentID = @documentId AND di.DeletedOn IS NULL
                        ORDER BY di.LineNumber";

            var items = (await cn.QueryAsync<dynamic>(itemsSql, new { documentId })).ToList();

            // Nothing is sent to the bridge when there are no live items. Soft-deleted lines are
            // excluded by the query.
            if (items.Count == 0) return BadRequest(new { error = "La factura original no tiene partidas para clonar." });

            // 4. Identificar el cliente
            long nuevoClienteFinal = nuevoClienteId.HasValue && nuevoClienteId.Value > 0
                ? nuevoClienteId.Value
                : (long)original.BusinessEntityID;

            // A title that already ends in " (Copia ...)" is cut back to its base so cloning a
            // clone doesn't stack suffixes. For example, "Servicio (Copia A12)" becomes "Servicio"
            // and then "Servicio (Copia B7)". The check is > 0, so a title that starts with "
            // (Copia " is kept whole.
            string baseTitle = (string)original.Title ?? "";
            int suffix = baseTitle.IndexOf(" (Copia ");
            if (suffix > 0) baseTitle = baseTitle.Substring(0, suffix).Trim();

            string nuevoTitulo = !string.IsNullOrEmpty(baseTitle)
                ? $"{baseTitle} (Copia {original.FolioPrefix}{original.Folio})"
                : $"Copia {original.FolioPrefix}{original.Folio}";

            // T16: datos fiscales del destinatario desde orgCustomer/orgBusinessEntity y, si faltan,
            // desde el docDocumentCFD original. Si el RFC es generico (XAXX010101000 / XEXX010101000)
            // UsoCFDI pasa a S01 y el Regimen a 616.
            string nuevoUso         = "";
            string nuevoRegimen     = "";
            string nuevoExportacion = "01";
            string nuevoMetodo      = "";
            string nuevoForma       = "";
            string nuevoRFC         = "";
            try
            {
                // Looks up the target customer, which is the original customer unless a positive
                // nuevoClienteId was passed. A missing row or an error leaves the fields empty for
                // the fallbacks below.
                var custRow = await cn.QueryFirstOrDefaultAsync<dynamic>(@"
                        SELECT cust.MetodoPago, cust.FormaPago, cust.ReceptorUsoCFDI,
                               be.BusinessEntityKey AS Rfc
                        FROM orgCustomer cust WITH(NOLOCK)
                        LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = cust.BusinessEntityID
                        WHERE cust.BusinessEntityID = @cli
                          AND cust.DeletedOn IS NULL", new { cli = nuevoClienteFinal });
                if (custRow != null)
                {
                    string cliMetodo = custRow.MetodoPago as string ?? "";
                    string cliForma  = custRow.FormaPago as string ?? "";
                    string cliUso    = custRow.ReceptorUsoCFDI as string ?? "";
                    nuevoRFC = custRow.Rfc as string ?? "";
                    if (!string.IsNullOrWhiteSpace(cliMetodo)) nuevoMetodo = cliMetodo;
                    if (!string.IsNullOrWhiteSpace(cliForma))  nuevoForma  = cliForma;
                    if (!string.IsNullOrWhiteSpace(cliUso))    nuevoUso    = cliUso;
                }
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "Lookup orgCustomer fallo (Clonar)");
            }
            // Customer values found above take priority, and the original CFD only fills what is
            // still empty. ReceptorUsoCFDI is tried before UsoCFDI. Regimen and Exportacion come
            // only from the original CFD, and a non-null Exportacion replaces the "01" default.
            if (cfd != null)
            {
                // Dapper dynamic rows implement IDictionary<string, object>, so TryGetValue skips
                // optional columns that were left out of the SELECT instead of throwing.
                var cfdDict = (IDictionary<string, object>)cfd;
                if (string.IsNullOrEmpty(nuevoMetodo) && cfdDict.TryGetValue("MetodoPago", out var cfdMetodo) && cfdMetodo != null) nuevoMetodo = cfdMetodo.ToString()!;
                if (string.IsNullOrEmpty(nuevoForma) && cfdDict.TryGetValue("FormaPago", out var cfdForma) && cfdForma != null) nuevoForma = cfdForma.ToString()!;
                if (string.IsNullOrEmpty(nuevoUso) && cfdDict.TryGetValue("ReceptorUsoCFDI", out var cfdReceptorUso) && cfdReceptorUso != null) nuevoUso = cfdReceptorUso.ToString()!;
                if (string.IsNullOrEmpty(nuevoUso) && cfdDict.TryGetValue("UsoCFDI", out var cfdUso) && cfdUso != null) nuevoUso = cfdUso.ToString()!;
                if (cfdDict.TryGetValue("RegimenFiscalReceptor", out var cfdRegimen) && cfdRegimen != null) nuevoRegimen = cfdRegimen.ToString()!;
                if (cfdDict.TryGetValue("Exportacion", out var cfdExportacion) && cfdExportacion != null) nuevoExportacion = cfdExportacion.ToString()!;
            }
            // Last-resort defaults for anything neither the customer nor the original CFD
            // supplied. The generic-RFC test for UsoCFDI runs only when it is still empty.
            if (string.IsNullOrEmpty(nuevoMetodo)) nuevoMetodo = "PPD";
            if (string.IsNullOrEmpty(nuevoForma))  nuevoForma  = "99";
            if (string.IsNullOrEmpty(nuevoUso))
            {
                bool generica = string.Equals(nuevoRFC, "XAXX010101000", System.StringComparison.OrdinalIgnoreCase) ||
                                string.Equals(nuevoRFC, "XEXX010101000", System.StringComparison.OrdinalIgnoreCase);
                nuevoUso = generica ? "S01" : "G03";
            }
            // Outside the generic RFCs, an empty regimen stays empty and is sent that way.
            if (string.IsNullOrEmpty(nuevoRegimen) && (string.Equals(nuevoRFC, "XAXX010101000", System.StringComparison.OrdinalIgnoreCase) ||
                                                       string.Equals(nuevoRFC, "XEXX010101000", System.StringComparison.OrdinalIgnoreCase)))
            {
                nuevoRegimen = "616";
            }

            // 6. Construir payload para el Puente C#
            var payload = new
            {
                documentoId     = 0,
                entidadId       = nuevoClienteFinal,
                titulo          = nuevoTitulo,
                comentarios     = (string)original.Comments ?? "",
                referencia      = "",
                moduloID        = (long)original.ModuleID,
                prefijo         = (string)original.FolioPrefix ?? "",
                contactoVentas  = original.SalesRepContactID != null ? (long?)Convert.ToInt64(original.SalesRepContactID) : null,
                depotId         = original.DepotID != null ? (long?)Convert.ToInt64(original.DepotID) : null,
                currencyId      = original.CurrencyID != null ? (long?)Convert.ToInt64(original.CurrencyID) : null,
                moneda          = currencyKey,
                tipoCambio      = original.Rate != null ? Convert.ToDouble(original.Rate) : 1.0,
                descuentoGlobal = Convert.ToDouble(original.DiscountGlobalPerc ?? 0),
                paymentTermId   = original.PaymentTermID != null ? (long?)Convert.ToInt64(original.PaymentTermID) : null,
                metodoPago      = nuevoMetodo,
                formaPago       = nuevoForma,
                usoCFDI         = nuevoUso,
                regimenFiscal   = nuevoRegimen,
                exportacion     = nuevoExportacion,
                partidas        = items.Select(i => new
                {
                    productoId      = (long)(i.ProductID ?? 0L),
                    cantidad        = Convert.ToDouble(i.Quantity ?? 0),
                    precioUnitario  = Convert.ToDouble(i.UnitPrice ?? 0),
                    descripcion     = (string?)(i.Description ?? ""),
                    codigoProducto  = (string?)(i.ProductKey ?? ""),
                    descuentoPerc   = Convert.ToDouble(i.Descuento ?? i.DiscountPerc ?? 0),
                    objetoImp       = (string?)(i.ObjetoImpuesto ?? "02"),
                    claveProdServ   = (string?)(i.ClaveProdServ ?? ""),
                    claveUnidad     = (string?)(i.ClaveUnidad ?? ""),
                    unidad          = (string?)(i.Unit ?? ""),
                    ivaPerc         = Convert.ToDouble(i.IVAPerc ?? 0),
                    iepsPerc        = Convert.ToDouble(i.IEPSPerc ?? 0)
                }).ToList()
            };

            // 7. Enviar al Puente
            using var httpClient = _bridgeFactory.Create();
            // The timeout has to be set before this client sends its first request, because
            // HttpClient rejects changes after that.
            httpClient.Timeout = TimeSpan.FromMinutes(5);

            var json = JsonSerializer.Serialize(payload);
            var contentPuente = new StringContent(json, Encoding.UTF8, "application/json");

            HttpResponseMessage responsePuente;
            string respuestaBruta;
            try
            {
                // A timeout surfaces as TaskCanceledException. The filter below turns it into 504
                // only when the caller hasn't aborted. A caller abort falls through to the outer
                // catch.
                responsePuente = await httpClient.PostAsync("sdk/generar-factura", contentPuente);
                respuestaBruta = await responsePuente.Content.ReadAsStringAsync();
            }
            catch (TaskCanceledException tce) when (!HttpContext.RequestAborted.IsCancellationRequested)
            {
                // Bridge tarda mucho: reportar 504 con mensaje claro.
                _logger.LogWarning(tce, "Timeout al clonar doc {Id} — bridge no respondió en 5min", documentId);
                return StatusCode(504, new { success = false, error = $"Timeout: el bridge tardó más de 5 min en clonar el doc {documentId}. Probablemente había otra operación BriteVex en curso. Intenta de nuevo en unos segundos." });
            }

            if (!responsePuente.IsSuccessStatusCode)
            {
                // The bridge status code and raw body are passed through to the client unchanged.
                return StatusCode((int)responsePuente.StatusCode, new { error = "Error en el Bridge: " + respuestaBruta });
            }

            // 8) Extraer DocumentID nuevo del JSON de respuesta del bridge (T17).
            long documentIdNuevo = 0;
            bool exito = true;
            string mensaje = "";
            try
            {
                // If the body is not a JSON object, EnumerateObject throws and is only logged. The
                // DocumentID then stays 0 and the request ends in the 400 below.
                var respDoc = JsonSerializer.Deserialize<JsonElement>(respuestaBruta);
                foreach (var prop in respDoc.EnumerateObject())
                {
                    // Names are compared ignoring case. If several id properties appear, the last
                    // one parsed wins.
                    if (prop.Name.Equals("documentId", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("documentID", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("docId", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("newDocumentId", StringComparison.OrdinalIgnoreCase))
                    {
                        // Only a JSON number is accepted. An id sent as a string leaves the value
                        // at 0, which counts as a failure.
                        if (prop.Value.TryGetInt64(out var v)) documentIdNuevo = v;
                    }
                    else if (prop.Name.Equals("success", StringComparison.OrdinalIgnoreCase))
                    {
                        // Only a literal false marks failure. A missing or non-boolean "success"
                        // still counts as success.
                        if (prop.Value.ValueKind == JsonValueKind.False) exito = false;
                    }
                    else if (prop.Name.Equals("mensaje", StringComparison.OrdinalIgnoreCase) ||
                             prop.Name.Equals("message", StringComparison.OrdinalIgnoreCase) ||
                             prop.Name.Equals("error", StringComparison.OrdinalIgnoreCase))
                    {
                        if (prop.Value.ValueKind == JsonValueKind.String) mensaje = prop.Value.GetString() ?? "";
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "No se pudo extraer DocumentID nuevo del response del bridge");
            }

            // 8b) Si el bridge reporto fallo (success=false) o no devolvio DocId, propagamos
            //     un error claro al frontend en vez de un OK "exito" falso.
            if (!exito || documentIdNuevo <= 0)
            {
                // Falls back to a generic text when the bridge gave no message, mensaje or error
                // string.
                var msgFinal = string.IsNullOrWhiteSpace(mensaje)
                    ? "No se pudo crear la factura clonada en BriteVex."
                    : mensaje;
                _logger.LogWarning("Clonacion factura {Id} rechazada por el bridge: {Msg}", documentId, msgFinal);
                return BadRequest(new { success = false, error = msgFinal });
            }

            // 9) Completar en el clon los campos que el bridge no escribe.
            if (documentIdNuevo > 0)
            {
                try
                {
                    // The clone already exists in the accounting software at this point. A failure
                    // here is only logged and the caller still gets 200, so a retry won't create a
                    // second copy.
                    await CompletarClonConCamposExtra(documentIdNuevo, original, currencyKey, cfd,
                        items.ToList(), schemaCurrency, schemaCfd, schemaCfdItem);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Bridge creo el clon doc {NewId} pero el PATCH posterior fallo. El clon puede tener campos incompletos.", documentIdNuevo);
                }
            }

            // The bridge's JSON is returned as-is, not a response shaped by this controller.
            var dynResponse = JsonSerializer.Deserialize<object>(respuestaBruta);
            return Ok(dynResponse);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al clonar factura {Id}", documentId);
            // Any unhandled failure, including SQL errors, returns 500 with the exception message.
            return StatusCode(500, new { error = ex.Message });
        }
    }
}
