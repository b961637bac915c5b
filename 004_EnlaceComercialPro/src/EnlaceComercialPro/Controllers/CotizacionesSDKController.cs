/*
 * Reads customer quotes (DocumentType 1) from a SQL Server view with Dapper and returns JSON
 * lists, single quotes with their items, client name suggestions, or a filled HTML print template.
 * Each method opens its own SqlConnection from the accessor's connection string and shares no
 * state beyond the injected accessor and logger. The print path runs in a fixed order: quote
 * header, items, issuing entity, template lookup with a fallback file, header token replacement,
 * expansion of the DETAIL block per item, removal of leftover tokens, then logo substitution. The
 * static helpers at the end turn nullable database values into decimals, strings, dates and a
 * series/number split.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// API de cotizaciones (DocumentType=1).
    ///
    /// Fuente: vwLBSDocCustomerQuoteList (sin filtro base por DocumentType).
    /// </summary>
    [Route("api/cotizaciones-sdk")]
    [ApiController]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [RequiresModule("MOD_COTIZACIONES_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    public class CotizacionesSDKController : ControllerBase
    {
        private const int DOC_TYPE_COTIZACION = 1;
        private const string FALLBACK_TEMPLATE = @"C:\Compac\ComercialSP\Formatos\Facturacion-IBCotizacion.htm";

        private readonly IConnectionStringAccessor _csAccessor;
        private readonly ILogger<CotizacionesSDKController> _logger;
        /// <summary>
        /// The getter runs on each access, so every method reads the accessor's current value
        /// rather than a value cached at construction.
        /// </summary>
        private string _connectionString => _csAccessor.GetConexionZALSAZO();

        public CotizacionesSDKController(IConnectionStringAccessor csAccessor, ILogger<CotizacionesSDKController> logger)
        {
            _csAccessor = csAccessor;
            _logger = logger;
        }

        [NonAction]
        [HttpGet("listar")]
        public async Task<IActionResult> Listar(
            int page = 1, int size = 50,
            string? from = null, string? to = null,
            long? clienteId = null, string? folio = null)
        {
            // The filter below uses whatever this returns, so a null or non-positive result leaves
            // the client filter off entirely.
            clienteId = ClienteOwnershipValidator.CoerceClienteId(User, clienteId);

            try
            {
                using var db = new SqlConnection(_connectionString);
                // Example: page 3 with size 50 gives offset 100. A page of 0 or less gives a
                // negative product, which Math.Max turns into 0.
                int offset = Math.Max(0, (page - 1) * size);
                // Rows fetched are clamped to the range 10 to 200. A requested size of 5 fetches
                // 10 rows, and 500 fetches 200.
                int limit = Math.Clamp(size, 10, 200);

                DateTime? fromDt = TryParseDate(from);
                DateTime? toDt = TryParseDate(to);
                // Only the upper bound moves: 2024-03-05 becomes 2024-03-05 23:59:59, while the
                // lower bound stays at midnight.
                if (toDt.HasValue)
                {
                    // incluir todo el día to
                    toDt = toDt.Value.Date.AddDays(1).AddSeconds(-1);
                }

                // The folio is matched as a substring through a parameter. Null, empty or
                // whitespace input adds no condition.
                string folioWhere = string.IsNullOrWhiteSpace(folio) ? "" : "AND v.DocFolio LIKE '%' + @folio + '%'";
                // Only a positive client id adds the ownership condition. Zero or null lists
                // quotes of every client.
                string clienteWhere = clienteId.HasValue && clienteId.Value > 0 ? "AND v.OwnedBusinessEntityID = @cli" : "";
                string dateWhere = "";
                // One of four cases is chosen: both bounds use BETWEEN, a single bound uses >= or
                // <=, and no bounds add nothing. TRY_CAST turns unconvertible dates into NULL,
                // which fails every comparison and so drops the row.
                if (fromDt.HasValue && toDt.HasValue)
                    dateWhere = "AND TRY_CAST(v.DateDocument AS DATE) BETWEEN @fromDt AND @toDt";
                else if (fromDt.HasValue)
                    dateWhere = "AND TRY_CAST(v.DateDocument AS DATE) >= @fromDt";
                else if (toDt.HasValue)
                    dateWhere = "AND TRY_CAST(v.DateDocument AS DATE) <= @toDt";

                // Two statements share the same WHERE fragments, so the count is the size of the
                // whole filtered set, not of the page. OFFSET/FETCH needs the ORDER BY, and
                // sorting by DocumentID descending puts the highest ids first.
                string sql = $@"
                    SELECT v.DocumentID, v.DocFolio, v.DateDocument, v.DateDocDelivery,
                           v.BusinessEntityName, v.DepotName, v.Sucursal, v.SalesRep,
                           v.PaymentTermName, v.Currency, v.IntlSymbol, v.Rate,
                           v.SubTotal, v.TotalTax, v.TotalDiscount, v.Total,
                           v.Cancelled, v.Deleted, v.Validated, v.Printed, v.InUse,
                           v.Comments, v.Title,
                           v.BusinessEntityPhone, v.BusinessEntityEmail,
                           v.MainContactName, v.MainContactPhone, v.MainContactEmail
                    FROM vwLBSDocCustomerQuoteList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      {dateWhere}
                      {clienteWhere}
                      {folioWhere}
                    ORDER BY v.DocumentID DESC
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;

                    SELECT COUNT(*)
                    FROM vwLBSDocCustomerQuoteList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      {dateWhere}
                      {clienteWhere}
                      {folioWhere};";

                // Every parameter is sent even when its condition was not added to the text.
                // Absent values become 0 and an empty string so that Dapper has a value to bind.
                using var multi = await db.QueryMultipleAsync(sql, new
                {
                    offset,
                    limit,
                    fromDt,
                    toDt,
                    cli = clienteId ?? 0,
                    folio = folio ?? ""
                });

                // Result sets must be read in the order the statements appear: rows first, then
                // the single count.
                var rows = (await multi.ReadAsync()).ToList();
                int total = await multi.ReadSingleAsync<int>();

                // The size in the response is the clamped limit, not the value the caller asked
                // for.
                return Ok(new { ok = true, total, page, size = limit, rows });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[CotizacionesSDK/listar] error");
                // The exception message is passed to the caller along with the 500 status.
                return StatusCode((int)HttpStatusCode.InternalServerError, new { ok = false, error = ex.Message });
            }
        }

        [NonAction]
        [HttpGet("detalle/{id:long}")]
        public async Task<IActionResult> Detalle(long id)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);

                // Unlike the list, this lookup has no Cancelled or Deleted condition, so any
                // DocumentID in the view is returned.
                const string sqlHeader = @"SELECT * FROM vwLBSDocCustomerQuoteList WHERE DocumentID = @id";
                var header = await db.QueryFirstOrDefaultAsync<dynamic>(sqlHeader, new { id });
                if (header == null)
                    return NotFound(new { ok = false, error = "Cotizacion no encontrada" });

                // An item counts as live when DeletedOn is null or earlier than 1900-01-01; later
                // dates exclude it. Lines come back in LineNumber order.
                const string sqlItems = @"
                    SELECT i.LineNumber, i.ProductKey, i.Description, i.Quantity, i.UnitPrice,
                           i.DiscountPerc, i.TaxPerc, i.Total AS TotalItem, i.ClaveUnidad
                    FROM docDocumentItem i WITH(NOLOCK)
                    WHERE i.DocumentID = @id
                      AND (i.DeletedOn IS NULL OR i.DeletedOn < '1900-01-01')
                    ORDER BY i.LineNumber";

                var items = (await db.QueryAsync<dynamic>(sqlItems, new { id })).ToList();

                // Header and items are returned as dynamic rows, so the JSON field names follow
                // the view and table columns.
                return Ok(new { ok = true, header, items });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[CotizacionesSDK/detalle] error id={id}", id);
                return StatusCode((int)HttpStatusCode.InternalServerError, new { ok = false, error = ex.Message });
            }
        }

        [NonAction]
        [HttpGet("clientes-filter")]
        public async Task<IActionResult> ClientesFilter(string? q)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // An empty q matches every name. DISTINCT on id and name with TOP 50 caps
                // suggestions at 50 pairs, sorted by name.
                const string sql = @"
                    SELECT DISTINCT TOP 50 v.OwnedBusinessEntityID AS id, v.BusinessEntityName AS nombre
                    FROM vwLBSDocCustomerQuoteList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      AND (@q IS NULL OR @q = '' OR v.BusinessEntityName LIKE '%' + @q + '%')
                    ORDER BY v.BusinessEntityName";
                // A null q is sent as an empty string, which the SQL treats like no filter.
                var rows = await db.QueryAsync<dynamic>(sql, new { q = q ?? "" });
                return Ok(rows);
            }
            catch (Exception ex)
            {
                return StatusCode((int)HttpStatusCode.InternalServerError, new { error = ex.Message });
            }
        }

        [NonAction]
        [HttpGet("pdf/{id:long}")]
        public async Task<IActionResult> Pdf(long id)
        {
            string? html = null;
            // Each step appends a note here, and the list is returned with any error response to
            // show how far the method got.
            var diag = new List<string>();
            try
            {
                using var db = new SqlConnection(_connectionString);

                // === header ===
                const string sqlHeader = @"SELECT * FROM vwLBSDocCustomerQuoteList WHERE DocumentID = @id";
                dynamic? header = await db.QueryFirstOrDefaultAsync<dynamic>(sqlHeader, new { id });

                // A missing quote returns 404 before any template or file work is done.
                if (header == null)
                    return NotFound("Cotizacion no encontrada");

                diag.Add($"Cotizacion: DocFolio={header.DocFolio}");

                // === items ===
                const string sqlItems = @"
                    SELECT i.LineNumber, i.ProductKey, i.Description, i.Quantity, i.UnitPrice,
                           i.DiscountPerc, i.TaxPerc, i.Total AS TotalItem, i.ClaveUnidad
                    FROM docDocumentItem i WITH(NOLOCK)
                    WHERE i.DocumentID = @id
                      AND (i.DeletedOn IS NULL OR i.DeletedOn < '1900-01-01')
                    ORDER BY i.LineNumber";

                List<dynamic> items = (await db.QueryAsync<dynamic>(sqlItems, new { id })).ToList();
                diag.Add($"Items: {items.Count}");

                // === emisor (orgBusinessEntity.IsOwned=1) ===
                // CFD.LogoEmpresa y campos fiscales
                const string sqlEmisor = @"
                    SELECT TOP 1
                        be.OfficialName AS Nombre,
                        ISNULL(info.OfficialNumber, '') AS RFC,
                        ISNULL(be.CompanyTypeName, '') AS RegimenFiscal,
                        ISNULL(cfd.LogoEmpresa, '') AS LogoEmpresa,
                        ISNULL(info.AddressFiscalStreet, '') AS Calle,
                        ISNULL(info.AddressFiscalExtNumber, '') AS NoExt,
                        ISNULL(info.AddressFiscalIntNumber, '') AS NoInt,
                        '' AS Colonia,
                        ISNULL(info.AddressFiscalZipCode, '') AS CP,
                        ISNULL(info.AddressFiscalMunicipality, '') AS Municipio,
                        ISNULL(info.AddressFiscalStateProvince, '') AS Estado,
                        ISNULL(info.AddressFiscalCountryName, '') AS Pais,
                        ISNULL(info.BusinessEntityPhone, '') AS Phone1,
                        ISNULL(info.BusinessEntityEmail, '') AS BusinessEntityEmail
                    FROM orgBusinessEntity be WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntityMainInfo info WITH(NOLOCK)
                        ON info.BusinessEntityID = be.BusinessEntityID
                    LEFT JOIN orgBusinessEntityCFD cfd WITH(NOLOCK)
                        ON cfd.BusinessEntityID = be.BusinessEntityID
                    WHERE be.IsOwned = 1";

                // If no owned entity exists, emisor is null and each emisor?. access below yields
                // an empty string via StringOrEmpty.
                dynamic? emisor = await db.QueryFirstOrDefaultAsync<dynamic>(sqlEmisor);
                string emisorRfc = StringOrEmpty(emisor?.RFC);
                diag.Add($"Emisor: {emisor?.Nombre} ({emisorRfc})");

                // === encontrar plantilla HTML (DocumentType=1) ===
                string? templatePath = null;
                try
                {
                    // Prefers a template flagged as default, then the highest TemplateID, skipping
                    // rows with no file name.
                    const string sqlPrint = @"
                        SELECT TOP 1 FileName FROM vwCPPrintFormat
                        WHERE DocumentType = @t AND FileName IS NOT NULL AND FileName <> ''
                        ORDER BY DefaultTemplate DESC, TemplateID DESC";
                    templatePath = await db.QueryFirstOrDefaultAsync<string>(sqlPrint, new { t = DOC_TYPE_COTIZACION });
                    diag.Add($"vwCPPrintFormat[type={DOC_TYPE_COTIZACION}]: {templatePath ?? "(null)"}");
                }
                catch (Exception ex)
                {
                    // A failed lookup is recorded, not rethrown, so the fallback file can still be
                    // tried.
                    diag.Add($"Lookup plantilla fallo: {ex.Message}");
                }

                // A path from the database that is missing on disk is treated the same as no path.
                if (string.IsNullOrEmpty(templatePath) || !System.IO.File.Exists(templatePath))
                {
                    templatePath = System.IO.File.Exists(FALLBACK_TEMPLATE) ? FALLBACK_TEMPLATE : null;
                    diag.Add($"Fallback: {templatePath ?? "(no existe)"}");
                }

                // With no usable template the response is 500 and includes the diagnostic notes.
                if (templatePath == null)
                    return StatusCode((int)HttpStatusCode.InternalServerError, new { error = "No se encontro plantilla HTML para Cotizacion (DocumentType=1)", diag });

                try
                {
                    // On .NET Core the windows-1252 code page is unavailable until
                    // CodePagesEncodingProvider is registered. The catch registers it and retries
                    // once, and a second failure falls through to the outer catch.
                    html = await System.IO.File.ReadAllTextAsync(templatePath, Encoding.GetEncoding("windows-1252"));
                }
                catch
                {
                    System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);
                    html = await System.IO.File.ReadAllTextAsync(templatePath, Encoding.GetEncoding("windows-1252"));
                }

                // === tokens header ===
                decimal subTotal = ToDec(header.SubTotal);
                decimal totalImpuestos = ToDec(header.TotalTax);
                decimal descuentoTotal = ToDec(header.TotalDiscount);
                decimal totalVenta = ToDec(header.Total);

                string folio = StringOrEmpty(header.DocFolio);
                (string serieParsed, string folioParsed) = SplitFolio(folio);

                // Logo en Base64 (leer archivo, embed data URI)
                string logoValue = "";
                {
                    // The logo file path comes from the entity's CFD row. A missing or nonexistent
                    // file leaves logoValue empty.
                    string logoPath = StringOrEmpty(emisor?.LogoEmpresa);
                    if (!string.IsNullOrEmpty(logoPath) && System.IO.File.Exists(logoPath))
                    {
                        byte[] bytes = System.IO.File.ReadAllBytes(logoPath);
                        string ext = Path.GetExtension(logoPath).ToLowerInvariant().TrimStart('.');
                        // Only png and gif are recognised; every other extension, including jpg
                        // and none, is labelled jpeg.
                        string mime = ext == "png" ? "png" : ext == "gif" ? "gif" : "jpeg";
                        logoValue = $"data:image/{mime};base64,{Convert.ToBase64String(bytes)}";
                    }
                }

                // Keys are the literal bracketed token text in the template, including the
                // Format(...) forms, so they must match the template character for character. Some
                // values appear under two spellings so that either form in a template is filled.
                // N2 formatting follows the current culture.
                var tokens = new Dictionary<string, string>
                {
                    ["LogoEmpresa"] = logoValue,
                    ["EmisorNombre"] = StringOrEmpty(emisor?.Nombre),
                    ["EmisorRFC"] = emisorRfc,
                    ["EmisorRfc"] = emisorRfc,
                    ["EmisorRegimenFiscal33"] = StringOrEmpty(emisor?.RegimenFiscal),
                    ["EmisorRegimenFiscal"] = StringOrEmpty(emisor?.RegimenFiscal),
                    ["EmisorDomicilioFiscalCalle"] = StringOrEmpty(emisor?.Calle),
                    ["EmisorDomicilioFiscalNoExterior"] = StringOrEmpty(emisor?.NoExt),
                    ["EmisorDomicilioFiscalNoInterior"] = StringOrEmpty(emisor?.NoInt),
                    ["EmisorDomicilioFiscalColonia"] = StringOrEmpty(emisor?.Colonia),
                    ["EmisorDomicilioFiscalCodigoPostal"] = StringOrEmpty(emisor?.CP),
                    ["EmisorDomicilioFiscalMunicipio"] = StringOrEmpty(emisor?.Municipio),
                    ["EmisorDomicilioFiscalEstado"] = StringOrEmpty(emisor?.Estado),
                    ["EmisorDomicilioFiscalPais"] = StringOrEmpty(emisor?.Pais),
                    ["LugarExpedicion33"] = StringOrEmpty(emisor?.CP),
                    ["ReceptorNombre"] = StringOrEmpty(header.BusinessEntityName),
                    ["Serie"] = serieParsed,
                    ["Folio"] = folioParsed,
                    ["FechaExpedicion"] = StringOrEmpty(header.DateDocument),
                    ["FechaDocumento"] = StringOrEmpty(header.DateDocument),
                    ["SalesRep"] = StringOrEmpty(header.SalesRep),
                    ["NombreVendedorDocumento"] = StringOrEmpty(header.SalesRep),
                    ["Moneda33"] = StringOrEmpty(header.IntlSymbol),
                    ["Format(TipoCambio,#,##0.00)"] = ToDec(header.Rate).ToString("N2"),
                    ["TotalUnits"] = items.Sum(i => (double)(i.Quantity ?? 0d)).ToString("N2"),
                    ["CantidadConLetra"] = Services.NumeroALetrasHelper.ConvertirPesos(totalVenta, "PESOS"),
                    ["Format(SubTotal,#,##0.00)"] = subTotal.ToString("N2"),
                    ["Format(Subtotal,#,##0.00)"] = subTotal.ToString("N2"),
                    ["Format(DescuentoTotal,#,##0.00)"] = descuentoTotal.ToString("N2"),
                    ["Format(TotalImpuestosTrasladados,#,##0.00)"] = totalImpuestos.ToString("N2"),
                    ["Format(Total,#,##0.00)"] = totalVenta.ToString("N2"),
                    ["Comments"] = StringOrEmpty(header.Comments),
                    ["Title"] = StringOrEmpty(header.Title),
                };

                // Tokens are replaced across the whole document, DETAIL block included. Item
                // tokens are not keys here, so they survive for the per-line step. Values are
                // HTML-encoded before insertion.
                foreach (var kvp in tokens)
                {
                    html = html.Replace($"[{kvp.Key}]", WebUtility.HtmlEncode(kvp.Value));
                }

                // === DETAIL block ===
                var detailRegex = new Regex(@"<DETAIL>(.*?)</DETAIL>", RegexOptions.Singleline | RegexOptions.IgnoreCase);
                Match m = detailRegex.Match(html);
                if (m.Success)
                {
                    var detailTemplate = m.Groups[1].Value;
                    var sb = new StringBuilder();
                    foreach (var it in items)
                    {
                        decimal cantidad = ToDec(it.Quantity);
                        decimal valorUnitario = ToDec(it.UnitPrice);
                        decimal porcDescuento = ToDec(it.DiscountPerc);
                        // The discount is recomputed from quantity, price and percentage. Example:
                        // 2 × 100 at 10% gives 20.00.
                        decimal descuento = cantidad * valorUnitario * porcDescuento / 100m;
                        // The amount is the stored item total, not recalculated from the values
                        // above.
                        decimal importe = ToDec(it.TotalItem);

                        var line = detailTemplate;
                        line = line.Replace("[NumeroIdentificacion]", WebUtility.HtmlEncode(StringOrEmpty(it.ProductKey)));
                        line = line.Replace("[Cantidad]", cantidad.ToString("N2"));
                        line = line.Replace("[UnidadDeMedida]", WebUtility.HtmlEncode(StringOrEmpty(it.ClaveUnidad)));
                        line = line.Replace("[Descripcion]", WebUtility.HtmlEncode(StringOrEmpty(it.Description)));
                        line = line.Replace("[Format(ValorUnitario,#,##0.00)]", valorUnitario.ToString("N2"));
                        line = line.Replace("[Format(Descuento,#,##0.00)]", descuento.ToString("N2"));
                        line = line.Replace("[Format(Importe,#,##0.00)]", importe.ToString("N2"));
                        sb.Append(line);
                    }
                    // Replacing m.Value removes the DETAIL tags along with their inner template.
                    // With no items the block becomes empty.
                    html = html.Replace(m.Value, sb.ToString());
                }

                // === strip tokens restantes ===
                html = Regex.Replace(html, @"\[[A-Za-z][^\[\]]*\]", "");

                // === fix logo paths ===
                foreach (var logoPath in new[] {
                    @"C:\Compac\ComercialSP\LOGOCHIKYSIBC.JPG",
                    @"C:\Compac\ComercialSP\LOGOCHIKYS.JPG",
                    @"C:\Compac\ComercialSP\LOGOQUAVERO.jpg",
                    @"C:\Compac\ComercialSP\LOGOQUAVERO.png",
                    @"C:\Compac\ComercialSP\logozenlelio.png" })
                {
                    html = html.Replace($"src=\"{logoPath}\"", $"src=\"{logoValue}\"");
                    html = html.Replace($"src='{logoPath}'", $"src='{logoValue}'");
                }

                // The result is the filled HTML sent as UTF-8 text.
                return Content(html, "text/html", System.Text.Encoding.UTF8);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[CotizacionesSDK/pdf] id={id}", id);
                return StatusCode((int)HttpStatusCode.InternalServerError, new { error = ex.Message, diag = diag });
            }
        }

        /// <summary>
        /// Null, DBNull and values Convert.ToDecimal rejects all become 0, so a bad column yields
        /// 0.00 instead of an error.
        /// </summary>
        private static decimal ToDec(object? v)
        {
            if (v == null || v == DBNull.Value) return 0m;
            try { return Convert.ToDecimal(v); } catch { return 0m; }
        }

        /// <summary>
        /// Non-null values use their own ToString, so dates and numbers are formatted with the
        /// current culture.
        /// </summary>
        private static string StringOrEmpty(object? v) => v?.ToString() ?? "";

        /// <summary>
        /// Tries the exact invariant form yyyy-MM-dd first, then falls back to current-culture
        /// parsing, and returns null when both fail or the input is blank.
        /// </summary>
        private static DateTime? TryParseDate(string? s)
        {
            if (string.IsNullOrWhiteSpace(s)) return null;
            if (DateTime.TryParseExact(s, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture,
                                       System.Globalization.DateTimeStyles.None, out var d))
                return d;
            if (DateTime.TryParse(s, out var d2))
                return d2;
            return null;
        }

        /// <summary>
        /// The serie is the run of characters before the first digit. "ABC" gives ("ABC", ""),
        /// "123" gives ("", "123"), and "A1B2" gives ("A", "1B2").
        /// </summary>
        private static (string serie, string folio) SplitFolio(string docFolio)
        {
            if (string.IsNullOrEmpty(docFolio)) return ("", "");
            int i = 0;
            while (i < docFolio.Length && !char.IsDigit(docFolio[i])) i++;
            if (i == 0) return ("", docFolio);
            return (docFolio.Substring(0, i), docFolio.Substring(i));
        }
    }
}
