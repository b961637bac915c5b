/*
 * Serves read-only HTTP endpoints over sales quotations: a paged, filtered list, a detail view, a
 * client autocomplete and a printable HTML rendering. Each request opens its own SqlConnection
 * from the accessor's connection string and passes it to the static repository classes, which run
 * the queries. Detail and print first load the header (404 if absent). When the signed-in user
 * carries a client key, they compare it with the document's client before loading items. Printing
 * then resolves a template file, fills its {{...}} placeholders and its ITEMS row block, inlines
 * the logo as a data URI and returns the HTML. Failures are logged and returned as 500 responses
 * with a generic message.
 */
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

/// <summary>
/// Cotizaciones (tipo 1) vía SDK.
///
/// Solo lectura: listar, detalle, autocomplete de clientes y la cotización
/// imprimible (HTML armado sobre la plantilla). Editar/alta/cancelar queda fuera.
/// </summary>
[Route("api/cotizaciones-sdk")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_COTIZACIONES_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("CotizacionesSDK", "PedidosSDK", "FacturasSDK")]
public class CotizacionesSDKController : ControllerBase
{
    /// <summary>
    /// Document type passed to the per-type template lookup when the quotation has no template of
    /// its own.
    /// </summary>
    private const int DOC_TYPE_COTIZACION = 1;
    /// <summary>
    /// Last-resort template, used only when the document and type lookups yield nothing or a path
    /// that does not exist on disk.
    /// </summary>
    private const string FALLBACK_TEMPLATE = @"C:\Compac\ComercialSP\Formatos\Plantilla_Cotizacion_Cliente.html";

    private readonly IConnectionStringAccessor _csAccessor;
    private readonly ILogger<CotizacionesSDKController> _logger;

    public CotizacionesSDKController(
        IConnectionStringAccessor csAccessor,
        ILogger<CotizacionesSDKController> logger)
    {
        _csAccessor = csAccessor;
        _logger = logger;
    }

    /// <summary>
    /// Read through the accessor on every use, so each action builds its connection from the value
    /// current at that moment.
    /// </summary>
    private string _connectionString => _csAccessor.GetConexionIBC();

    // ── HELPERS ──────────────────────────────────────────────────────────────

    private static decimal ToDec(object? v)
    {
        // Null, DBNull and values Convert.ToDecimal rejects all become 0, so a bad amount prints
        // as 0.00 instead of failing the page.
        if (v == null || v == DBNull.Value) return 0m;
        try { return Convert.ToDecimal(v); } catch { return 0m; }
    }

    /// <summary>
    /// A null value yields an empty string, so placeholders fed from missing fields come out blank.
    /// </summary>
    private static string StringOrEmpty(object? v) => v?.ToString() ?? "";

    /// <summary>
    /// Wraps the LIKE wildcards [, % and _ in brackets so they match literally, and doubles single
    /// quotes; e.g. 50%_a becomes 50[%][_]a. The [ replacement runs first so the brackets added for
    /// % and _ are not escaped again.
    /// </summary>
    private static string EscaparLike(string s)
        => s.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]").Replace("'", "''");

    /// <summary>
    /// Devuelve el cliente asociado al documento, o -1 si no existe.
    /// Usado para validar el scope del cliente antes de mostrar documentos.
    /// </summary>
    private static async Task<long> ClienteDelDocumentoAsync(SqlConnection db, long id)
    {
        var cliente = await SqlCotizacionesRepository.ObtenerClienteDelDocumentoAsync(db, id);
        return cliente ?? -1;
    }

    private static DateTime? TryParseDate(string? s)
    {
        // Blank or whitespace input means no date bound.
        if (string.IsNullOrWhiteSpace(s)) return null;
        // The exact yyyy-MM-dd form is tried first with the invariant culture; only if that fails
        // does the culture-dependent general parse run, and input neither accepts is treated as no
        // bound.
        if (DateTime.TryParseExact(s, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.None, out var dt)) return dt;
        if (DateTime.TryParse(s, out var dt2)) return dt2;
        return null;
    }

    /// <summary>Parte un folio tipo "COT-0000001234" en (prefijo, numeros).</summary>
    private static (string letras, string numeros) SplitFolio(string docFolio)
    {
        // A null or empty folio gives two empty parts.
        if (string.IsNullOrEmpty(docFolio)) return ("", "");
        int i = 0;
        while (i < docFolio.Length && !char.IsDigit(docFolio[i])) i++;
        if (i == 0) return ("", docFolio); // sin prefijo → pasar como numero
        // The prefix is everything before the first digit and the rest is the number part even if
        // it holds more letters: A1B2 gives (A, 1B2), and an all-letter folio such as ABC gives
        // (ABC, empty).
        return (docFolio[..i], docFolio[i..]);
    }

    // ── LISTAR ───────────────────────────────────────────────────────────────

    [HttpGet("listar")]
    public async Task<IActionResult> Listar(
        int page = 1, int size = 50,
        string? from = null, string? to = null,
        long? clienteId = null, string? folio = null, string? search = null)
    {
        // The requested clienteId passes through GetClaveClienteOrNull before the query, and the
        // repository filters by whatever it returns.
        clienteId = User.GetClaveClienteOrNull(clienteId);
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Size is clamped to 1..200 and a page below 1 counts as 1; e.g. page 3, size 50 gives
            // offset 100, while size 500 becomes 200.
            var limite = Math.Clamp(size, 1, 200);
            var offset = Math.Max(0, (Math.Max(page, 1) - 1) * limite);
            // Unparseable dates become null and drop that bound instead of rejecting the request.
            var desde = TryParseDate(from);
            var hasta = TryParseDate(to);
            // "hasta" incluye el día completo.
            if (hasta.HasValue) hasta = hasta.Value.Date.AddDays(1).AddSeconds(-1);
            // Folio and search text are escaped for LIKE before the repository uses them; null
            // becomes an empty string.
            var (items, total) = await SqlCotizacionesRepository.ListarAsync(
                db, offset, limite, desde, hasta,
                clienteId,
                EscaparLike(folio ?? ""),
                EscaparLike(search ?? ""));
            // The page is echoed as requested, while size reports the clamped limit.
            return Ok(new { ok = true, total, page = page, size = limite, items });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Cotizaciones/listar] error listando");
            return StatusCode(500, new { ok = false, error = "Error al consultar cotizaciones" });
        }
    }

    // ── DETALLE ──────────────────────────────────────────────────────────────

    [HttpGet("detalle/{id:long}")]
    public async Task<IActionResult> Detalle(long id)
    {
        try
        {
            // Null means the user has no client key, and then no scope check is made.
            var claveClienteScope = User.GetClaveClienteOrNull();
            using var db = new SqlConnection(_connectionString);
            dynamic? encabezado = await SqlCotizacionesRepository.ObtenerEncabezadoAsync(db, id);
            // Existence is checked before scope, so a missing id gives 404 for every user.
            if (encabezado == null) return NotFound(new { ok = false, error = "Cotización no encontrada" });
            if (claveClienteScope.HasValue)
            {
                var clienteDelDoc = await ClienteDelDocumentoAsync(db, id);
                // A mismatch returns Forbid before any items are loaded.
                if (clienteDelDoc != claveClienteScope.Value) return Forbid();
            }
            List<dynamic> items = await SqlCotizacionesRepository.ObtenerItemsAsync(db, id);
            return Ok(new { ok = true, header = encabezado, items });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Cotizaciones/detalle/{Id}] error", id);
            return StatusCode(500, new { ok = false, error = "Error al consultar cotizaciones" });
        }
    }

    // ── CLIENTES AUTOCOMPLETE ────────────────────────────────────────────────

    /// <summary>
    /// Autocomplete de clientes SDK.
    /// </summary>
    [HttpGet("clientes-filter")]
    public async Task<IActionResult> ClientesFilter(string? q)
    {
        try
        {
            // A user limited to one client key may not browse the client catalogue.
            if (User.GetClaveClienteOrNull().HasValue) return Forbid();
            using var db = new SqlConnection(_connectionString);
            // A null q becomes an empty string and is escaped for LIKE like the list filters; the
            // rows are returned unchanged.
            var rows = await SqlCotizacionesRepository.BuscarClientesAsync(db, EscaparLike(q ?? ""));
            return Ok(rows);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Cotizaciones/clientes-filter] error");
            return StatusCode(500, new { error = "Error al consultar cotizaciones" });
        }
    }

    // ── PDF ──────────────────────────────────────────────────────────────────

    /// <summary>
    /// Cotización imprimible: carga la plantilla HTML, reemplaza los datos de
    /// empresa/documento/partidas y devuelve el HTML listo para imprimir.
    /// </summary>
    [HttpGet("pdf/{id:long}")]
    public async Task<IActionResult> Pdf(long id)
    {
        // Collects a trace of each step, written to the log only when no template is found or an
        // exception ends the request.
        var diag = new List<string>();
        try
        {
            var claveClienteScope = User.GetClaveClienteOrNull();
            using var db = new SqlConnection(_connectionString);

            dynamic? encabezado = await SqlCotizacionesRepository.ObtenerEncabezadoAsync(db, id);
            if (encabezado == null) return NotFound("Cotización no encontrada");
            // Same scope check as Detalle, done before items, company data or the template are
            // read.
            if (claveClienteScope.HasValue)
            {
                var clienteDelDoc = await ClienteDelDocumentoAsync(db, id);
                if (clienteDelDoc != claveClienteScope.Value) return Forbid();
            }
            diag.Add($"encabezado: {encabezado.FolioCompleto}");

            List<dynamic> items = await SqlCotizacionesRepository.ObtenerItemsAsync(db, id);
            diag.Add($"items: {items.Count}");

            dynamic? empresa = await SqlCamposRepository.ObtenerEmpresaAsync(db);
            string nombreEmpresa = StringOrEmpty(empresa?.RazonSocial);
            diag.Add($"empresa: {empresa?.Rfc} {nombreEmpresa}");

            // Plantilla: la del documento; si no hay, la del tipo de documento.
            string? plantilla = null;
            // A failing lookup is recorded in diag and leaves the path null, so the request falls
            // through to the fallback template instead of failing.
            try
            {
                plantilla = await SqlCamposRepository.ObtenerRutaPlantillaAsync(db, id);
                if (string.IsNullOrEmpty(plantilla))
                    plantilla = await SqlCamposRepository.ObtenerRutaPlantillaPorTipoAsync(db, DOC_TYPE_COTIZACION);
                diag.Add("plantilla: " + (plantilla ?? "(null)"));
            }
            catch (Exception ex)
            {
                diag.Add("plantilla error: " + ex.Message);
            }

            // A path that is set but missing on disk is treated like no path.
            if (string.IsNullOrEmpty(plantilla) || !System.IO.File.Exists(plantilla))
            {
                plantilla = System.IO.File.Exists(FALLBACK_TEMPLATE) ? FALLBACK_TEMPLATE : null;
                diag.Add("fallback: " + (plantilla ?? "(ninguno)"));
            }

            if (plantilla == null)
            {
                _logger.LogWarning("[Cotizaciones/pdf/{Id}] sin plantilla. Diag: {Diag}", id, string.Join(" | ", diag));
                return StatusCode(500, new { error = "No se encontró plantilla para cotización." });
            }

            string html;
            try
            {
                html = await System.IO.File.ReadAllTextAsync(plantilla, Encoding.GetEncoding("windows-1252"));
            }
            catch
            {
                // El proveedor de code pages puede no estar registrado todavía.
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
                // Second attempt after registering the provider; if this also throws, the outer
                // catch logs it and returns 500.
                html = await System.IO.File.ReadAllTextAsync(plantilla, Encoding.GetEncoding("windows-1252"));
            }

            decimal subtotal  = ToDec(encabezado.Subtotal);
            decimal descuento = ToDec(encabezado.Descuento);
            decimal impuesto  = ToDec(encabezado.Impuesto);
            decimal total     = ToDec(encabezado.Total);
            decimal pendiente = ToDec(encabezado.Pendiente);

            // The two parts feed the doctos.serie and doctos.folio placeholders below.
            var (letras, numeros) = SplitFolio((string)encabezado.FolioCompleto ?? "");

            // Logo de la empresa embebido como data URI.
            var logoDataUri = "";
            // No company row or no logo path leaves the data URI empty.
            string logoPath = (string)empresa?.logo ?? "";
            if (!string.IsNullOrEmpty(logoPath) && System.IO.File.Exists(logoPath))
            {
                var bytes = System.IO.File.ReadAllBytes(logoPath);
                var ext = System.IO.Path.GetExtension(logoPath).ToLowerInvariant().TrimStart('.');
                // Extensions other than png and gif, including jpg and bmp, are labelled jpeg.
                var mime = ext == "png" ? "png" : ext == "gif" ? "gif" : "jpeg";
                logoDataUri = "data:image/" + mime + ";base64," + Convert.ToBase64String(bytes);
            }

            // Several keys share one source so templates using either name get the same value,
            // e.g. direccion and domicilio. Amounts use N2: two decimals with the current
            // culture's separators. Total units sums Cantidad as double with null as 0, so
            // quantities 2.5 and 1 give 3.50.
            var vars = new Dictionary<string, string>
            {
                ["logo"] = logoDataUri,
                ["empresa.rfc"] = StringOrEmpty(empresa?.Rfc),
                ["empresa.nombre"] = nombreEmpresa,
                ["empresa.razon_social"] = nombreEmpresa,
                ["empresa.direccion"] = StringOrEmpty(empresa?.Direccion),
                ["empresa.domicilio"] = StringOrEmpty(empresa?.Direccion),
                ["empresa.colonia"] = StringOrEmpty(empresa?.Colonia),
                ["empresa.ciudad"] = StringOrEmpty(empresa?.Ciudad),
                ["empresa.estado"] = StringOrEmpty(empresa?.Estado),
                ["empresa.telefono1"] = StringOrEmpty(empresa?.Telefono),
                ["empresa.cp"] = StringOrEmpty(empresa?.CodigoPostal),
                ["empresa.pais"] = StringOrEmpty(empresa?.Pais),
                ["empresa.email"] = StringOrEmpty(empresa?.Email),
                ["empresa.web"] = StringOrEmpty(empresa?.Web),
                ["empresa.codigo_postal"] = StringOrEmpty(empresa?.CodigoPostal),
                ["doctos.fecha"] = StringOrEmpty(encabezado.Fecha),
                ["doctos.serie"] = letras,
                ["doctos.folio"] = numeros,
                ["cliente.nombre"] = StringOrEmpty(encabezado.ClienteNombre),
                ["cliente.razon_social"] = StringOrEmpty(encabezado.ClienteNombre),
                ["Observaciones"] = StringOrEmpty(encabezado.Observaciones),
                ["doctos.observaciones"] = StringOrEmpty(encabezado.Observaciones),
                ["doctos.moneda"] = StringOrEmpty(encabezado.Moneda),
                ["doctos.pendiente"] = pendiente.ToString("N2"),
                ["doctos.total_unidades"] = items.Sum(i => (double)(i.Cantidad ?? 0d)).ToString("N2"),
                ["doctos.total_letra"] = NumeroALetrasHelper.Convertir(total, StringOrEmpty(encabezado.Moneda)),
                ["doctos.subtotal"] = subtotal.ToString("N2"),
                ["doctos.neto"] = subtotal.ToString("N2"),
                ["doctos.impuesto"] = impuesto.ToString("N2"),
                ["doctos.descuento"] = descuento.ToString("N2"),
                ["doctos.total"] = total.ToString("N2"),
                ["Agente"] = StringOrEmpty(encabezado.Agente),
                ["Estatus"] = StringOrEmpty(encabezado.Estatus),
            };

            // Every value is HTML-encoded except logo, a data URI meant for attributes.
            // Placeholders not in the dictionary, such as the item tags, are left for the later
            // steps.
            foreach (var kv in vars)
                html = html.Replace("{{" + kv.Key + "}}", kv.Key == "logo" ? kv.Value : WebUtility.HtmlEncode(kv.Value));

            // Bloque de partidas: se repite la fila plantilla por cada item.
            var bloque = new Regex(@"<!--ITEMS-->(.*?)<!--/ITEMS-->", RegexOptions.Singleline | RegexOptions.IgnoreCase).Match(html);
            // Only the first ITEMS block is matched; Singleline lets the row template span lines,
            // and the lazy group stops at the first closing marker.
            if (bloque.Success)
            {
                var sb = new StringBuilder();
                foreach (var it in items)
                {
                    decimal cantidad = ToDec(it.Cantidad);
                    decimal precio = ToDec(it.Precio);
                    decimal importe = ToDec(it.Importe);
                    decimal factor = ToDec(it.Factor);
                    // The line subtotal is recomputed from price, quantity and factor, e.g. 10 × 3
                    // × 1 = 30, while importe is printed as stored.
                    var subtotalPartida = precio * cantidad * factor;

                    // Each item starts from a fresh copy of the row template.
                    string fila = bloque.Groups[1].Value;
                    fila = fila.Replace("{{item.codigo}}", WebUtility.HtmlEncode(StringOrEmpty(it.Codigo)));
                    fila = fila.Replace("{{item.cantidad}}", cantidad.ToString("N2"));
                    fila = fila.Replace("{{item.descripcion}}", WebUtility.HtmlEncode(StringOrEmpty(it.Descripcion)));
                    fila = fila.Replace("{{item.unidad}}", WebUtility.HtmlEncode(StringOrEmpty(it.Unidad)));
                    fila = fila.Replace("{{item.precio}}", precio.ToString("N2"));
                    fila = fila.Replace("{{item.subtotal}}", subtotalPartida.ToString("N2"));
                    fila = fila.Replace("{{item.importe}}", importe.ToString("N2"));
                    sb.Append(fila);
                }
                // The whole block, markers included, is replaced by the rows, and with no items it
                // is removed. This must precede the stripping of leftover tags, or the item tags
                // in the row template would be erased first.
                html = html.Replace(bloque.Value, sb.ToString());
            }

            // Tags sin valor se eliminan.
            html = Regex.Replace(html, @"\{\{[^}]*\}\}", "");

            // Templates that point an img at a logo file by name get the data URI instead, in both
            // quote styles.
            foreach (var nombreLogo in new[] { "logo.png", "logo.jpg", "logo.jpeg", "logo.gif", "logo.bmp" })
            {
                html = html.Replace("src=\"" + nombreLogo + "\"", "src=\"" + logoDataUri + "\"");
                html = html.Replace("src='" + nombreLogo + "'", "src='" + logoDataUri + "'");
            }
            // With no logo, img tags whose src is empty, including those just filled from the
            // names above, are removed so no broken image shows.
            if (string.IsNullOrEmpty(logoDataUri))
                html = Regex.Replace(html, @"<img[^>]*src=[""']\s*[""'][^>]*>", "", RegexOptions.IgnoreCase);

            // The text is sent as UTF-8, whatever encoding the template file used.
            return Content(html, "text/html", Encoding.UTF8);
        }
        catch (Exception ex)
        {
            // The diag trace is logged with the exception, and the caller gets only the generic
            // message.
            _logger.LogError(ex, "[Cotizaciones/pdf/{Id}] error. Diag: {Diag}", id, string.Join(" | ", diag));
            return StatusCode(500, new { error = "Error al consultar cotizaciones" });
        }
    }
}
