/*
 * Serves admin endpoints for customer orders: a paged, filtered list, a single order with its
 * lines, a customer lookup for filters, and an HTML print view. Each action opens its own
 * SqlConnection from the accessor and queries views and tables with Dapper. The print view loads
 * the order, its lines and the owned issuing entity, then picks an HTML template from the
 * print-format view or a fixed file path. It fills bracketed tags, repeats the DETAIL block once
 * per line, strips leftover tags and embeds the logo. Failures are logged and returned as 500
 * responses carrying the exception message.
 */
using System.Globalization;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers;

[Route("api/pedidos-sdk")]
[ApiController]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[RequiresModule("MOD_PEDIDOS_SDK", fallbackModules: new[] { "MOD_SDK_ERP", "MOD_COMERCIAL" })]
/// <summary>Controlador de pedidos sdk.</summary>
public partial class PedidosSDKController : ControllerBase
{
    private readonly IConnectionStringAccessor _csAccessor;
    private readonly ILogger<PedidosSDKController> _logger;
    // Evaluated on every access, so each action asks the accessor for the connection string again
    // instead of caching it in the controller.
    private string _connectionString => _csAccessor.GetConexionZALSAZO();

    public PedidosSDKController(IConnectionStringAccessor csAccessor, ILogger<PedidosSDKController> logger)
    {
        _csAccessor = csAccessor;
        _logger = logger;
    }

    // Document type used to look up the print template; the template query compares it with
    // vwCPPrintFormat.DocumentType.
    private const int DOC_TYPE_PEDIDO = 2;
    // Template path used when the lookup returns nothing or returns a file that does not exist on
    // this server's disk.
    private const string FALLBACK_TEMPLATE = @"C:\Compac\ComercialSP\Formatos\Modelo_Venta_Pro.htm";

    // ==================== LISTAR PEDIDOS ====================

    [HttpGet("listar")]
    public async Task<IActionResult> Listar(
        int page = 1,
        int size = 50,
        string? from = null,
        string? to = null,
        long? clienteId = null,
        string? folio = null)
    {
        // The coerced value replaces the caller's clienteId and alone decides whether the owner
        // filter below is applied.
        clienteId = ClienteOwnershipValidator.CoerceClienteId(User, clienteId);
        try
        {
            using var db = new SqlConnection(_connectionString);

            // Size is clamped to 10..200 before computing the offset, and the offset never goes
            // below zero: page=3,size=500 gives limit 200 and offset 400; page=0,size=20 gives
            // -20, floored to 0.
            var offset = Math.Max(0, (page - 1) * Math.Clamp(size, 10, 200));
            var limit = Math.Clamp(size, 10, 200);

            // Unparseable dates come back null, so the matching bound is dropped instead of
            // causing an error.
            DateTime? dFrom = TryParseDate(from);
            DateTime? dTo = TryParseDate(to);
            if (dTo.HasValue)
            {
                // Moves the upper bound to the last second of that day, so a date d becomes d
                // 23:59:59 and the whole day is included.
                var end = dTo.Value.Date.AddDays(1).AddSeconds(-1);
                dTo = end;
            }

            // Substring match on the folio; the value stays a bound parameter and only the fixed
            // SQL fragment is interpolated.
            var folioWhere = string.IsNullOrWhiteSpace(folio) ? "" : "AND v.DocFolio LIKE '%' + @folio + '%'";
            // Filtro de privacidad: el cliente solo puede ver sus propios documentos.
            var clienteWhere = clienteId.HasValue && clienteId.Value > 0 ? "AND v.OwnedBusinessEntityID IN (SELECT BusinessEntityID FROM orgBusinessEntity WHERE BusinessEntityID = @cli)" : "";
            // Chooses one of four date filters depending on which bounds were given; with neither
            // bound there is no date filter.
            var dateWhere = "";
            if (dFrom.HasValue && dTo.HasValue)
                dateWhere = "AND TRY_CAST(v.DateDocument AS DATE) BETWEEN @fromDt AND @toDt";
            else if (dFrom.HasValue)
                dateWhere = "AND TRY_CAST(v.DateDocument AS DATE) >= @fromDt";
            else if (dTo.HasValue)
                dateWhere = "AND TRY_CAST(v.DateDocument AS DATE) <= @toDt";

            // Two statements share the same interpolated filters, so the count in the second one
            // describes the same set as the paged rows. Any new filter must be added to both, or
            // the total will disagree with the pages.
            var sql = $@"
                    SELECT v.DocumentID, v.DocFolio, v.DateDocument, v.BusinessEntityName, v.RFC_Cliente,
                           v.DepotName, v.Sucursal, v.SalesRep, v.PaymentTermName, v.Currency, v.IntlSymbol,
                           v.SubTotal, v.TotalTax, v.TotalDiscount, v.Total,
                           v.Cancelled, v.Deleted, v.Invoiced, v.StatusDelivery,
                           v.TotalInvoiced, v.TotalInvoicePaid, v.TotalInvoiceBalance,
                           v.MetodoPago, v.FormaPago,
                           v.BusinessEntityPhone, v.BusinessEntityEmail,
                           v.Comments, v.InvoiceDocumentID
                    FROM vwLBSDocCustomerOrderList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      {dateWhere}
                      {clienteWhere}
                      {folioWhere}
                    ORDER BY v.DocumentID DESC
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;

                    SELECT COUNT(*)
                    FROM vwLBSDocCustomerOrderList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      {dateWhere}
                      {clienteWhere}
                      {folioWhere};";

            // cli and folio get defaults when null because Dapper still sends every property, even
            // when the SQL has no fragment that uses it.
            using var multi = await db.QueryMultipleAsync(sql, new
            {
                offset,
                limit,
                fromDt = dFrom,
                toDt = dTo,
                cli = clienteId ?? 0,
                folio = folio ?? ""
            });

            // Result sets must be read in the same order as the statements: rows first, then the
            // single count.
            var rows = (await multi.ReadAsync()).ToList();
            var total = await multi.ReadSingleAsync<int>();

            // size reports the clamped limit that was actually used, not the requested size.
            return Ok(new { ok = true, total, page, size = limit, rows });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[PedidosSDK/listar] error");
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    // ==================== DETALLE PEDIDO ====================

    [HttpGet("detalle/{id:long}")]
    public async Task<IActionResult> Detalle(long id)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);

            // Reads the header from the list view without the Cancelled/Deleted filter that Listar
            // uses, so cancelled or deleted orders are still returned here.
            var header = await db.QueryFirstOrDefaultAsync(
                "SELECT * FROM vwLBSDocCustomerOrderList WHERE DocumentID = @id",
                new { id });

            if (header == null)
                return NotFound(new { ok = false, error = "Pedido no encontrado" });

            // Lines are read with NOLOCK and ordered by LineNumber so they appear in document
            // order.
            var items = (await db.QueryAsync(@"
                    SELECT i.LineNumber, i.ProductKey, i.Description, i.Quantity, i.UnitPrice,
                           i.DiscountPerc, i.TaxPerc, i.Total AS TotalItem, i.ClaveUnidad
                    FROM docDocumentItem i WITH(NOLOCK)
                    WHERE i.DocumentID = @id
                    ORDER BY i.LineNumber", new { id })).ToList();

            return Ok(new { ok = true, encabezado = header, partidas = items });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[PedidosSDK/detalle] error id={id}", id);
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    // ==================== FILTRO CLIENTES ====================

    [HttpGet("clientes-filter")]
    public async Task<IActionResult> ClientesFilter(string? q)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Returns at most 50 distinct owners of active orders, sorted by name. A null q
            // becomes an empty string, and the empty-string branch makes the filter match every
            // row.
            var data = await db.QueryAsync(@"
                    SELECT DISTINCT TOP 50 v.OwnedBusinessEntityID AS id, v.BusinessEntityName AS nombre, v.RFC_Cliente AS rfc
                    FROM vwLBSDocCustomerOrderList v
                    WHERE v.Cancelled = 0 AND v.Deleted = 0
                      AND (@q IS NULL OR @q = '' OR v.BusinessEntityName LIKE '%' + @q + '%' OR v.RFC_Cliente LIKE '%' + @q + '%')
                    ORDER BY v.BusinessEntityName", new { q = q ?? "" });

            return Ok(data);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { error = ex.Message });
        }
    }

    // ==================== PDF / VISTA PREVIA PEDIDO ====================

    [HttpGet("pdf/{id:long}")]
    public async Task<IActionResult> Pdf(long id)
    {
        string html;
        // Collects step-by-step notes that are returned with every 500 response from this action,
        // so a failed render shows how far it got.
        var diag = new List<string>();

        try
        {
            using var db = new SqlConnection(_connectionString);

            // 1) Datos del pedido (vwLBSDocCustomerOrderList)
            var header = await db.QueryFirstOrDefaultAsync(
                "SELECT * FROM vwLBSDocCustomerOrderList WHERE DocumentID = @id",
                new { id });

            if (header == null)
                return NotFound("Pedido no encontrado");

            diag.Add($"Pedido cargado: DocFolio={header.DocFolio}");

            // 2) Items
            var items = (await db.QueryAsync(@"
                    SELECT i.LineNumber, i.ProductKey, i.Description, i.Quantity, i.UnitPrice,
                           i.DiscountPerc, i.TaxPerc, i.Total AS TotalItem, i.ClaveUnidad
                    FROM docDocumentItem i WITH(NOLOCK)
                    WHERE i.DocumentID = @id
                    ORDER BY i.LineNumber", new { id })).ToList();

            diag.Add($"Items: {items.Count}");

            // 3) Emisor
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

            string emisorRfc = StringOrEmpty(emisor?.RFC);
            diag.Add($"Emisor: {emisor?.Nombre} ({emisorRfc})");

            // 4) Plantilla desde vwCPPrintFormat (DocumentType = 2 = Pedido)
            string templatePath = null;
            // A failed template lookup is only recorded in diag; execution continues to the
            // fallback path.
            try
            {
                // Prefers a template flagged as default, then the highest TemplateID, and skips
                // rows with no file name.
                templatePath = await db.QueryFirstOrDefaultAsync<string>(@"
                        SELECT TOP 1 FileName FROM vwCPPrintFormat
                        WHERE DocumentType = @t AND FileName IS NOT NULL AND FileName <> ''
                        ORDER BY DefaultTemplate DESC, TemplateID DESC",
                    new { t = DOC_TYPE_PEDIDO });
                diag.Add($"vwCPPrintFormat[type={DOC_TYPE_PEDIDO}]: {templatePath ?? "(null)"}");
            }
            catch (Exception ex)
            {
                diag.Add($"Lookup plantilla falló: {ex.Message}");
            }

            // A path from the database is used only when the file exists on disk; otherwise the
            // fixed fallback is tried, and if that is missing too the action returns 500.
            if (string.IsNullOrEmpty(templatePath) || !System.IO.File.Exists(templatePath))
            {
                templatePath = System.IO.File.Exists(FALLBACK_TEMPLATE) ? FALLBACK_TEMPLATE : null;
                diag.Add($"Fallback: {templatePath ?? "(no existe)"}");
            }

            if (templatePath == null)
                return StatusCode(500, new { error = $"No se encontró plantilla HTML para Pedido (DocumentType={DOC_TYPE_PEDIDO})", diag });

            // 5) Leer HTML
            try
            {
                // Templates are read as windows-1252. If that encoding is unavailable, the catch
                // registers the code-pages provider process-wide and reads again; a second failure
                // falls through to the outer catch.
                html = await System.IO.File.ReadAllTextAsync(templatePath, Encoding.GetEncoding("windows-1252"));
            }
            catch
            {
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
                html = await System.IO.File.ReadAllTextAsync(templatePath, Encoding.GetEncoding("windows-1252"));
            }

            // 6) Totales
            var subtotal = ToDec(header.SubTotal);
            var iva = ToDec(header.TotalTax);
            var descuento = ToDec(header.TotalDiscount);
            var totalGeneral = ToDec(header.Total);
            var tipoCambio = ToDec(header.Rate);

            // 7) Folio
            var (serie, folioNum) = SplitFolio((string)header.DocFolio ?? "");

            // 8) Logo
            var logoBase64 = "";
            var logoRawPath = StringOrEmpty(emisor?.LogoEmpresa);
            // The logo is embedded only if the configured path exists. Its extension picks png or
            // gif, and anything else is labelled jpeg before building a base64 data URI. Without a
            // logo the string stays empty.
            if (!string.IsNullOrEmpty(logoRawPath) && System.IO.File.Exists(logoRawPath))
            {
                var bytes = System.IO.File.ReadAllBytes(logoRawPath);
                var ext = System.IO.Path.GetExtension(logoRawPath).ToLowerInvariant().TrimStart('.');
                var mime = ext == "png" ? "png" : ext == "gif" ? "gif" : "jpeg";
                logoBase64 = $"data:image/{mime};base64,{Convert.ToBase64String(bytes)}";
            }

            // 9) Reemplazo de tags
            var etiquetas = new Dictionary<string, string>();
            etiquetas["LogoEmpresa"] = logoBase64;
            etiquetas["EmisorNombre"] = StringOrEmpty(emisor?.Nombre);
            etiquetas["EmisorRFC"] = emisorRfc;
            etiquetas["EmisorRfc"] = emisorRfc;
            etiquetas["EmisorRegimenFiscal33"] = StringOrEmpty(emisor?.RegimenFiscal);
            etiquetas["EmisorRegimenFiscal"] = StringOrEmpty(emisor?.RegimenFiscal);
            etiquetas["EmisorDomicilioFiscalCalle"] = StringOrEmpty(emisor?.Calle);
            etiquetas["EmisorDomicilioFiscalNoExterior"] = StringOrEmpty(emisor?.NoExt);
            etiquetas["EmisorDomicilioFiscalNoInterior"] = StringOrEmpty(emisor?.NoInt);
            etiquetas["EmisorDomicilioFiscalColonia"] = StringOrEmpty(emisor?.Colonia);
            etiquetas["EmisorDomicilioFiscalCodigoPostal"] = StringOrEmpty(emisor?.CP);
            etiquetas["EmisorDomicilioFiscalMunicipio"] = StringOrEmpty(emisor?.Municipio);
            etiquetas["EmisorDomicilioFiscalEstado"] = StringOrEmpty(emisor?.Estado);
            etiquetas["EmisorDomicilioFiscalPais"] = StringOrEmpty(emisor?.Pais);
            etiquetas["LugarExpedicion33"] = StringOrEmpty(emisor?.CP);
            etiquetas["ReceptorNombre"] = StringOrEmpty(header.BusinessEntityName);
            etiquetas["ReceptorRfc"] = StringOrEmpty(header.RFC_Cliente);
            etiquetas["ReceptorRFC"] = StringOrEmpty(header.RFC_Cliente);
            etiquetas["Serie"] = serie;
            etiquetas["Folio"] = folioNum;
            etiquetas["FechaExpedicion"] = StringOrEmpty(header.DateDocument);
            etiquetas["FechaDocumento"] = StringOrEmpty(header.DateDocument);
            etiquetas["SalesRep"] = StringOrEmpty(header.SalesRep);
            etiquetas["NombreVendedorDocumento"] = StringOrEmpty(header.SalesRep);
            etiquetas["FormaDePago33"] = StringOrEmpty(header.FormaPago);
            etiquetas["MetodoDePago33"] = StringOrEmpty(header.MetodoPago);
            etiquetas["Moneda33"] = StringOrEmpty(header.IntlSymbol);
            etiquetas["Format(TipoCambio,#,##0.00)"] = tipoCambio.ToString("N2");
            // Quantities are summed as double, and a null quantity counts as 0.
            etiquetas["TotalUnits"] = items.Sum(i => (double)(i.Quantity ?? 0)).ToString("N2");
            etiquetas["CantidadConLetra"] = NumeroALetrasHelper.ConvertirPesos(totalGeneral, "PESOS");
            etiquetas["Format(SubTotal,#,##0.00)"] = subtotal.ToString("N2");
            etiquetas["Format(Subtotal,#,##0.00)"] = subtotal.ToString("N2");
            etiquetas["Format(DescuentoTotal,#,##0.00)"] = descuento.ToString("N2");
            etiquetas["Format(TotalImpuestosTrasladados,#,##0.00)"] = iva.ToString("N2");
            etiquetas["Format(Total,#,##0.00)"] = totalGeneral.ToString("N2");
            etiquetas["Comments"] = StringOrEmpty(header.Comments);

            foreach (var kvp in etiquetas)
            {
                // Every value except the logo data URI is HTML-encoded before insertion. These
                // header tags are replaced before the DETAIL block is expanded, so a header key
                // equal to a line tag would put the header value into every row.
                var valor = kvp.Key == "LogoEmpresa" ? kvp.Value : WebUtility.HtmlEncode(kvp.Value);
                html = html.Replace("[" + kvp.Key + "]", valor);
            }

            // 10) Detalle
            var detailRegex = new Regex(@"<DETAIL>(.*?)</DETAIL>",
                RegexOptions.Singleline | RegexOptions.IgnoreCase);
            var detailMatch = detailRegex.Match(html);
            if (detailMatch.Success)
            {
                var detailTemplate = detailMatch.Groups[1].Value;
                var sb = new StringBuilder();

                foreach (var item in items)
                {
                    decimal qty = ToDec(item.Quantity);
                    decimal unitPrice = ToDec(item.UnitPrice);
                    decimal discPerc = ToDec(item.DiscountPerc);
                    decimal totalItem = ToDec(item.TotalItem);

                    // The discount amount is computed from the percentage rather than read:
                    // quantity 2, price 150 and 10% give 30.
                    var dscAmt = qty * unitPrice * discPerc / 100m;

                    var row = detailTemplate;
                    // Text fields are HTML-encoded and numbers are formatted N2. Each row is a
                    // fresh copy of the block, so the tags are filled again for every line.
                    row = row.Replace("[NumeroIdentificacion]", HtmlText(item.ProductKey))
                             .Replace("[Cantidad]", qty.ToString("N2"))
                             .Replace("[UnidadDeMedida]", HtmlText(item.ClaveUnidad))
                             .Replace("[Descripcion]", HtmlText(item.Description))
                             .Replace("[Format(ValorUnitario,#,##0.00)]", unitPrice.ToString("N2"))
                             .Replace("[Format(Descuento,#,##0.00)]", dscAmt.ToString("N2"))
                             .Replace("[Format(Importe,#,##0.00)]", totalItem.ToString("N2"));
                    sb.Append(row);
                }

                // Replaces the whole match, including the DETAIL tags, with the built rows. With
                // no items the block disappears. Without a DETAIL block no lines are rendered.
                html = html.Replace(detailMatch.Value, sb.ToString());
            }

            // 11) Limpia placeholders no reemplazados
            html = System.Text.RegularExpressions.Regex.Replace(html,
                @"\[[A-Za-z][^\[\]]*\]", "");

            // 12) Logo sobreescribe rutas locales
            var rutasLogoTemplate = new[]
            {
                @"C:\Compac\ComercialSP\LOGOCHIKYSIBC.JPG",
                @"C:\Compac\ComercialSP\LOGOCHIKYS.JPG",
                @"C:\Compac\ComercialSP\LOGOQUAVERO.jpg",
                @"C:\Compac\ComercialSP\LOGOQUAVERO.png",
                @"C:\Compac\ComercialSP\logozenlelio.png",
            };
            // Swaps known hard-coded local logo paths in src attributes, in both double and single
            // quotes, for the data URI, or for an empty src when no logo was found.
            foreach (var ruta in rutasLogoTemplate)
            {
                html = html.Replace("src=\"" + ruta + "\"", "src=\"" + logoBase64 + "\"");
                html = html.Replace("src='" + ruta + "'", "src='" + logoBase64 + "'");
            }

            // Returns the filled HTML as text/html; no PDF conversion happens in this action.
            return Content(html, "text/html", Encoding.UTF8);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[PedidosSDK/pdf] id={id}", id);
            return StatusCode(500, new { error = ex.Message, diag });
        }
    }

    // ==================== HELPERS ====================

    private static decimal ToDec(object? v)
    {
        // Null, DBNull and conversion failures all map to 0. String values are converted with the
        // current culture.
        if (v == null || v == DBNull.Value) return 0m;
        try
        {
            return Convert.ToDecimal(v);
        }
        catch
        {
            return 0m;
        }
    }

    private static string StringOrEmpty(object? v) => v?.ToString() ?? "";

    // Null becomes an empty string before encoding, so templates never receive the text "null".
    private static string HtmlText(object? v) => WebUtility.HtmlEncode(StringOrEmpty(v));

    private static DateTime? TryParseDate(string? s)
    {
        if (string.IsNullOrWhiteSpace(s)) return null;
        // Tries the exact yyyy-MM-dd format with the invariant culture first, then a general parse
        // that depends on the server culture. Anything else returns null.
        if (DateTime.TryParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var d))
            return d;
        if (DateTime.TryParse(s, out var d2))
            return d2;
        return null;
    }

    private static (string, string) SplitFolio(string docFolio)
    {
        if (string.IsNullOrEmpty(docFolio)) return ("", "");
        var i = 0;
        while (i < docFolio.Length && !char.IsDigit(docFolio[i]))
            i++;
        // No leading non-digits means there is no series: "123" gives "" and "123". Only the
        // leading run counts, so "A1B2" gives "A" and "1B2", and an all-letter folio gives the
        // whole string as the series and an empty folio.
        if (i == 0) return ("", docFolio);
        return (docFolio.Substring(0, i), docFolio.Substring(i));
    }
}
