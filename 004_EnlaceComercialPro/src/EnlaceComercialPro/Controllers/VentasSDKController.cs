/*
 * Serves sales documents from a SQL Server view over HTTP, to callers who pass the role check and
 * the module filter on the class. A paged, filterable list, a single sale with its lines and a
 * client typeahead return JSON. A print endpoint fills an HTML print template with values from the
 * sale, the owned issuing entity and the item rows. Every action opens its own connection from the
 * accessor, so no database state is shared between calls; the static helpers at the end normalise
 * dates, numbers, strings and folios for all of them.
 */
using System.Text;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers;

[ApiController]
[Route("api/ventas-sdk")]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[EnlaceComercialPro.Filters.RequiresModule("MOD_VENTAS_SDK","MOD_SDK_ERP","MOD_COMERCIAL")]
public partial class VentasSDKController : ControllerBase
{
    /// <summary>
    /// Matches DocumentType in vwCPPrintFormat when the print action looks up a template; both
    /// template queries filter on it.
    /// </summary>
    private const int DOC_TYPE_VENTA = 2;

    /// <summary>
    /// Local path tried only when the database gives no template path or the file it names is not
    /// on this machine's disk.
    /// </summary>
    private const string FALLBACK_TEMPLATE = @"C:\Compac\ComercialSP\Formatos\Modelo_Venta_Pro.htm";

    private readonly IConnectionStringAccessor _csAccessor;
    private readonly ILogger<VentasSDKController> _logger;

    public VentasSDKController(IConnectionStringAccessor csAccessor, ILogger<VentasSDKController> logger)
    {
        _csAccessor = csAccessor;
        _logger = logger;
    }

    /// <summary>
    /// Read on every access, so each action asks the accessor for the connection string when it
    /// opens its connection.
    /// </summary>
    private string _connectionString => _csAccessor.GetConexionZALSAZO();

    [HttpGet("listar")]
    public async Task<IActionResult> Listar(
        int page = 1,
        int size = 50,
        string? from = null,
        string? to = null,
        long? clienteId = null,
        string? folio = null)
    {
        // Replaces the requested client id with the value the validator derives from the current
        // user and that id, before any filter is built from it.
        clienteId = ClienteOwnershipValidator.CoerceClienteId(User, clienteId);
        try
        {
            await using var db = new SqlConnection(_connectionString);
            // Page size is clamped to 10..200 before computing the offset, and Math.Max keeps page
            // 0 or negative pages at offset 0; e.g. page=3, size=5 gives limit 10 and offset 20.
            var offset = Math.Max(0, (page - 1) * Math.Clamp(size, 10, 200));
            var limit = Math.Clamp(size, 10, 200);
            DateTime? fromDt = TryParseDate(from);
            DateTime? toDt = TryParseDate(to);
            // A "to" date that parses to midnight is pushed to 23:59:59 of the same day, so the
            // whole day counts as included.
            if (toDt.HasValue) toDt = toDt.Value.Date.AddDays(1).AddSeconds(-1);

            // The user text is passed as the @folio parameter; only the fixed LIKE fragment is
            // spliced into the SQL.
            var folioSql = string.IsNullOrWhiteSpace(folio) ? "" : "AND v.DocFolio LIKE '%' + @folio + '%'";
            // The client filter is added only for an id above zero; null or 0 leaves all clients
            // in, which is why cli is sent as 0 when absent.
            var clienteSql = (clienteId.HasValue && clienteId.Value > 0)
                ? "AND v.OwnedBusinessEntityID IN (SELECT BusinessEntityID FROM orgBusinessEntity WHERE BusinessEntityID = @cli)"
                : "";

            var dateSql = "";
            // Picks one of three date fragments, so a single bound gives an open range and no
            // bounds adds no date condition.
            if (fromDt.HasValue && toDt.HasValue) dateSql = "AND TRY_CAST(v.DateDocument AS DATE) BETWEEN @fromDt AND @toDt";
            else if (fromDt.HasValue) dateSql = "AND TRY_CAST(v.DateDocument AS DATE) >= @fromDt";
            else if (toDt.HasValue) dateSql = "AND TRY_CAST(v.DateDocument AS DATE) <= @toDt";

            // The page query and the COUNT query reuse the same three fragments, so total counts
            // exactly the rows the filters allow across all pages.
            var sql = $@"
                    SELECT v.DocumentID, v.DocFolio, v.DateDocument, v.BusinessEntityName, v.RFC_Cliente,
                           v.DepotName, v.Sucursal, v.SalesRep, v.PaymentTermName, v.Currency, v.IntlSymbol,
                           v.SubTotal, v.TotalTax, v.TotalDiscount, v.Total,
                           v.Cancelled, v.Deleted, v.Invoiced, v.StatusExtraID,
                           v.TotalInvoiced, v.TotalInvoicePaid, v.TotalInvoiceBalance,
                           v.MetodoPago, v.FormaPago,
                           v.BusinessEntityPhone, v.BusinessEntityEmail,
                           v.Comments, v.InvoiceDocumentID
                    FROM vwLBSDocCustomerSaleList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      {dateSql}
                      {clienteSql}
                      {folioSql}
                    ORDER BY v.DocumentID DESC
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;

                    SELECT COUNT(*)
                    FROM vwLBSDocCustomerSaleList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      {dateSql}
                      {clienteSql}
                      {folioSql};";

            // QueryMultipleAsync returns both result sets in one round trip; they must be read in
            // statement order, rows first, then the count.
            using var multi = await db.QueryMultipleAsync(sql, new { offset, limit, fromDt, toDt, cli = clienteId ?? 0, folio = folio ?? "" });
            var items = (await multi.ReadAsync()).ToList();
            var total = await multi.ReadSingleAsync<int>();

            // size echoes the clamped limit, not the requested value, so the client sees the page
            // size actually used.
            return Ok(new { success = true, total, page, size = limit, items });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[VentasSDK/listar] error");
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [HttpGet("detalle/{id:long}")]
    public async Task<IActionResult> Detalle(long id)
    {
        try
        {
            await using var db = new SqlConnection(_connectionString);

            // Unlike the list, this lookup has no Cancelled/Deleted filter, so such sales are
            // still returned by id.
            var header = await db.QueryFirstOrDefaultAsync(
                @"SELECT * FROM vwLBSDocCustomerSaleList WHERE DocumentID = @id",
                new { id });

            if (header == null) return NotFound(new { success = false, message = "Venta no encontrada" });

            // Lines are read straight from docDocumentItem in LineNumber order; this column list
            // and alias TotalItem are the same ones the print action reads.
            var items = (await db.QueryAsync(@"
                    SELECT i.LineNumber, i.ProductKey, i.Description, i.Quantity, i.UnitPrice,
                           i.DiscountPerc, i.TaxPerc, i.Total AS TotalItem, i.ClaveUnidad
                    FROM docDocumentItem i WITH(NOLOCK)
                    WHERE i.DocumentID = @id
                    ORDER BY i.LineNumber", new { id })).ToList();

            return Ok(new { success = true, header, items });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[VentasSDK/detalle] error id={id}", id);
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    // Typeahead del filtro de cliente.
    [HttpGet("clientes-filter")]
    public async Task<IActionResult> ClientesFilter(string? q)
    {
        try
        {
            await using var db = new SqlConnection(_connectionString);
            // A null or empty q matches every row, giving the first 50 distinct clients by name;
            // DISTINCT covers id, name and RFC together, so one id with two spellings appears
            // twice.
            var rows = await db.QueryAsync(
                @"SELECT DISTINCT TOP 50 v.OwnedBusinessEntityID AS id, v.BusinessEntityName AS nombre, v.RFC_Cliente AS rfc
                    FROM vwLBSDocCustomerSaleList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      AND (@q IS NULL OR @q = '' OR v.BusinessEntityName LIKE '%' + @q + '%' OR v.RFC_Cliente LIKE '%' + @q + '%')
                    ORDER BY v.BusinessEntityName",
                new { q = q ?? "" });
            return Ok(rows);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { message = ex.Message });
        }
    }

    [HttpGet("pdf/{id:long}")]
    public async Task<IActionResult> Pdf(long id)
    {
        // Collects progress notes that are returned in the 500 responses, showing how far the
        // print build got.
        var diag = new List<string>();
        try
        {
            await using var db = new SqlConnection(_connectionString);

            // Same header and line queries as Detalle; any missing header ends the request with
            // 404 before the template is touched.
            var header = await db.QueryFirstOrDefaultAsync(
                "SELECT * FROM vwLBSDocCustomerSaleList WHERE DocumentID = @id",
                new { id });
            if (header == null) return NotFound("Venta no encontrada");
            diag.Add($"Venta cargada: DocFolio={header.DocFolio}");

            var items = (await db.QueryAsync(@"
                    SELECT i.LineNumber, i.ProductKey, i.Description, i.Quantity, i.UnitPrice,
                           i.DiscountPerc, i.TaxPerc, i.Total AS TotalItem, i.ClaveUnidad
                    FROM docDocumentItem i WITH(NOLOCK)
                    WHERE i.DocumentID = @id
                    ORDER BY i.LineNumber", new { id })).ToList();
            diag.Add($"Items: {items.Count}");

            // ── Emisor (Mi empresa) ──
            var emisor = await db.QueryFirstOrDefaultAsync(@"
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
                    WHERE be.IsOwned = 1");
            // emisor may be null when no owned entity exists; the null-conditional reads then
            // leave all issuer fields as empty strings.
            string emisorRfc = StringOrEmpty(emisor?.RFC);
            diag.Add($"Emisor: {emisor?.Nombre} ({emisorRfc})");

            // ── Plantilla (DocumentType = 2 desktop "Venta") ──
            string? templatePath = null;
            try
            {
                // First tries a template whose file name looks like a sale and is not a
                // purchase-order file, preferring the default template, then the highest
                // TemplateID.
                templatePath = await db.QueryFirstOrDefaultAsync<string>(@"
                        SELECT TOP 1 FileName FROM vwCPPrintFormat
                        WHERE DocumentType = @t AND FileName IS NOT NULL AND FileName <> ''
                          AND FileName NOT LIKE '%Orden_Compra%'
                          AND (FileName LIKE '%Venta%' OR FileName LIKE '%Sale%' OR FileName LIKE '%Modelo%')
                        ORDER BY DefaultTemplate DESC, TemplateID DESC",
                    new { t = DOC_TYPE_VENTA });
                if (string.IsNullOrEmpty(templatePath))
                {
                    // Second pass drops the name patterns and takes any non-empty file name of
                    // this document type, in the same order.
                    templatePath = await db.QueryFirstOrDefaultAsync<string>(@"
                            SELECT TOP 1 FileName FROM vwCPPrintFormat
                            WHERE DocumentType = @t AND FileName IS NOT NULL AND FileName <> ''
                            ORDER BY DefaultTemplate DESC, TemplateID DESC",
                        new { t = DOC_TYPE_VENTA });
                }
                diag.Add("vwCPPrintFormat[type=2,Venta]: " + (templatePath ?? "(null)"));
            }
            catch (Exception eTpl)
            {
                // A failing lookup is only recorded; the code continues to the fallback check with
                // templatePath still null.
                diag.Add("Lookup plantilla falló: " + eTpl.Message);
            }

            // A database path that does not exist on this server is treated the same as no path.
            if (string.IsNullOrEmpty(templatePath) || !System.IO.File.Exists(templatePath))
            {
                templatePath = System.IO.File.Exists(FALLBACK_TEMPLATE) ? FALLBACK_TEMPLATE : null;
                diag.Add("Fallback: " + (templatePath ?? "(no existe)"));
            }
            if (templatePath == null)
                return StatusCode(500, new { message = "No se encontró plantilla HTML para Venta (DocumentType=2)", diag });

            var html = "";
            // On .NET Core windows-1252 is available only after registering the code-pages
            // provider, so the first read can throw; the catch registers it and reads again.
            try { html = await System.IO.File.ReadAllTextAsync(templatePath, Encoding.GetEncoding("windows-1252")); }
            catch
            {
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
                html = await System.IO.File.ReadAllTextAsync(templatePath, Encoding.GetEncoding("windows-1252"));
            }

            // ── Mapeo de variables resueltas desde vwLBSDocCustomerSaleList ──
            var subtotal = ToDec(header.SubTotal);
            var impuestos = ToDec(header.TotalTax);
            var descuento = ToDec(header.TotalDiscount);
            var total = ToDec(header.Total);
            var tipoCambio = ToDec(header.Rate);
            // The view's DocFolio is split into a letter prefix and the rest; a null folio is read
            // as an empty one.
            var folioParts = SplitFolio((string)header.DocFolio ?? "");
            var serie = folioParts.Serie;
            var folio = folioParts.Folio;

            // Logo
            string logoPath = StringOrEmpty(emisor?.LogoEmpresa);
            string logoDataUri = "";
            // The logo file is embedded as a base64 data URI; the extension picks png or gif, and
            // anything else is labelled jpeg.
            if (!string.IsNullOrEmpty(logoPath) && System.IO.File.Exists(logoPath))
            {
                var bytes = System.IO.File.ReadAllBytes(logoPath);
                var ext = System.IO.Path.GetExtension(logoPath).ToLowerInvariant().TrimStart('.');
                var mime = ext == "png" ? "png" : ext == "gif" ? "gif" : "jpeg";
                logoDataUri = $"data:image/{mime};base64,{Convert.ToBase64String(bytes)}";
            }

            // Keys are bracketed placeholder names in the template; several appear twice in
            // different spellings so templates using either form get filled.
            var ctx = new Dictionary<string, string>
            {
                ["LogoEmpresa"] = logoDataUri,
                // Emisor
                ["EmisorNombre"]                    = StringOrEmpty(emisor?.Nombre),
                ["EmisorRFC"]                       = emisorRfc,
                ["EmisorRfc"]                       = emisorRfc,
                ["EmisorRegimenFiscal33"]           = StringOrEmpty(emisor?.RegimenFiscal),
                ["EmisorRegimenFiscal"]             = StringOrEmpty(emisor?.RegimenFiscal),
                ["EmisorDomicilioFiscalCalle"]      = StringOrEmpty(emisor?.Calle),
                ["EmisorDomicilioFiscalNoExterior"] = StringOrEmpty(emisor?.NoExt),
                ["EmisorDomicilioFiscalNoInterior"] = StringOrEmpty(emisor?.NoInt),
                ["EmisorDomicilioFiscalColonia"]    = StringOrEmpty(emisor?.Colonia),
                ["EmisorDomicilioFiscalCodigoPostal"]= StringOrEmpty(emisor?.CP),
                ["EmisorDomicilioFiscalMunicipio"]  = StringOrEmpty(emisor?.Municipio),
                ["EmisorDomicilioFiscalEstado"]     = StringOrEmpty(emisor?.Estado),
                ["EmisorDomicilioFiscalPais"]       = StringOrEmpty(emisor?.Pais),
                ["LugarExpedicion33"]               = StringOrEmpty(emisor?.CP),
                // Client
                ["ReceptorNombre"]                  = StringOrEmpty(header.BusinessEntityName),
                ["ReceptorRfc"]                     = StringOrEmpty(header.RFC_Cliente),
                ["ReceptorRFC"]                     = StringOrEmpty(header.RFC_Cliente),
                // Doc fields
                ["Serie"]                           = serie,
                ["Folio"]                           = folio,
                ["FechaExpedicion"]                 = StringOrEmpty(header.DateDocument),
                ["FechaDocumento"]                  = StringOrEmpty(header.DateDocument),
                ["SalesRep"]                        = StringOrEmpty(header.SalesRep),
                ["NombreVendedorDocumento"]         = StringOrEmpty(header.SalesRep),
                ["FormaDePago33"]                   = StringOrEmpty(header.FormaPago),
                ["MetodoDePago33"]                  = StringOrEmpty(header.MetodoPago),
                ["Moneda33"]                        = StringOrEmpty(header.IntlSymbol),
                ["Format(TipoCambio,#,##0.00)"]     = tipoCambio.ToString("N2"),
                ["TotalUnits"]                      = items.Sum(i => (double)(i.Quantity ?? 0d)).ToString("N2"),
                ["CantidadConLetra"]                = NumeroALetrasHelper.ConvertirPesos(total, "PESOS"),
                // Subtotal aliases
                ["Format(SubTotal,#,##0.00)"]       = subtotal.ToString("N2"),
                ["Format(Subtotal,#,##0.00)"]       = subtotal.ToString("N2"),
                ["Format(DescuentoTotal,#,##0.00)"] = descuento.ToString("N2"),
                ["Format(TotalImpuestosTrasladados,#,##0.00)"] = impuestos.ToString("N2"),
                ["Format(Total,#,##0.00)"]          = total.ToString("N2"),
                ["Comments"]                        = StringOrEmpty(header.Comments),
            };

            // Runs before the DETAIL expansion, so header placeholders written inside the row
            // block also receive header values; every value is HTML-encoded.
            foreach (var kv in ctx) html = html.Replace($"[{kv.Key}]", System.Net.WebUtility.HtmlEncode(kv.Value));

            // Item template
            var detailRgx = new System.Text.RegularExpressions.Regex(
                @"<DETAIL>(.*?)</DETAIL>",
                System.Text.RegularExpressions.RegexOptions.Singleline | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            // Non-greedy and Singleline, so only the first DETAIL block is matched, even across
            // line breaks; without one, no item rows are rendered.
            var m = detailRgx.Match(html);
            if (m.Success)
            {
                var sb = new StringBuilder();
                foreach (var item in items)
                {
                    var qty = ToDec(item.Quantity);
                    var price = ToDec(item.UnitPrice);
                    var totalItem = ToDec(item.TotalItem);
                    var disc = ToDec(item.DiscountPerc);
                    // Discount amount from the percentage: price 100, qty 3, disc 10 gives
                    // 100*3*10/100 = 30.
                    var importe = price * qty * disc / 100m;
                    // Each item starts from a fresh copy of the block's inner text, so rows do not
                    // leak values into each other.
                    var rowT = m.Groups[1].Value;
                    rowT = rowT.Replace("[NumeroIdentificacion]", System.Net.WebUtility.HtmlEncode(StringOrEmpty(item.ProductKey)));
                    // Numbers use N2 in the current culture and are not HTML-encoded; only text
                    // fields are.
                    rowT = rowT.Replace("[Cantidad]",             qty.ToString("N2"));
                    rowT = rowT.Replace("[UnidadDeMedida]",        System.Net.WebUtility.HtmlEncode(StringOrEmpty(item.ClaveUnidad)));
                    rowT = rowT.Replace("[Descripcion]",          System.Net.WebUtility.HtmlEncode(StringOrEmpty(item.Description)));
                    rowT = rowT.Replace("[Format(ValorUnitario,#,##0.00)]", price.ToString("N2"));
                    rowT = rowT.Replace("[Format(Descuento,#,##0.00)]",     importe.ToString("N2"));
                    rowT = rowT.Replace("[Format(Importe,#,##0.00)]",       totalItem.ToString("N2"));
                    sb.Append(rowT);
                }
                // Replaces the whole block, tags included, with the joined rows; with no items the
                // block disappears.
                html = html.Replace(m.Value, sb.ToString());
            }

            // Eliminar placeholders sin reemplazar
            html = System.Text.RegularExpressions.Regex.Replace(html, @"\[[A-Za-z][^\[\]]*\]", "");

            // Reemplazar logo corporativo en rutas antiguas
            foreach (var knownSrc in new[] {
                @"C:\Compac\ComercialSP\LOGOCHIKYSIBC.JPG",
                @"C:\Compac\ComercialSP\LOGOCHIKYS.JPG",
                @"C:\Compac\ComercialSP\LOGOQUAVERO.jpg",
                @"C:\Compac\ComercialSP\LOGOQUAVERO.png",
                @"C:\Compac\ComercialSP\logozenlelio.png"
            })
            {
                // Fixed image paths in older templates are pointed at the embedded logo, in both
                // double- and single-quoted src forms; with no logo, src becomes empty.
                html = html.Replace($"src=\"{knownSrc}\"", $"src=\"{logoDataUri}\"");
                html = html.Replace($"src='{knownSrc}'", $"src='{logoDataUri}'");
            }

            // The response is the filled HTML itself, sent as UTF-8 text/html, not a PDF file.
            return Content(html, "text/html", Encoding.UTF8);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[VentasSDK/pdf] id={id}", id);
            return StatusCode(500, new { message = ex.Message, diag });
        }
    }

    /// <summary>
    /// Returns 0 for null, DBNull or any value Convert.ToDecimal rejects, so callers never see a
    /// conversion exception.
    /// </summary>
    private static decimal ToDec(object? v)
    {
        if (v == null || v == DBNull.Value) return 0m;
        try { return Convert.ToDecimal(v); }
        catch { return 0m; }
    }

    private static string StringOrEmpty(object? v) => v?.ToString() ?? "";

    /// <summary>
    /// Tries the exact yyyy-MM-dd form with invariant culture first, then a culture-dependent
    /// general parse; blank or unparsable text gives null, which Listar treats as no bound.
    /// </summary>
    private static DateTime? TryParseDate(string? s)
    {
        if (string.IsNullOrWhiteSpace(s)) return null;
        return DateTime.TryParseExact(s, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, out var d) ? d
            : DateTime.TryParse(s, out var d2) ? d2 : null;
    }

    /// <summary>
    /// Splits at the first digit: "AB123" gives ("AB","123"), "123" gives ("","123"), and an
    /// all-letter folio such as "ABC" gives ("ABC","").
    /// </summary>
    private static (string Serie, string Folio) SplitFolio(string docFolio)
    {
        if (string.IsNullOrEmpty(docFolio)) return ("", "");
        var idx = 0;
        while (idx < docFolio.Length && !char.IsDigit(docFolio[idx])) idx++;
        return idx > 0 ? (docFolio[..idx], docFolio[idx..]) : ("", docFolio);
    }
}
