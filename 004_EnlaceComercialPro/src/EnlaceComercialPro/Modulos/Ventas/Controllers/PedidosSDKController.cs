/*
 * Serves the internal sales-order API: a paged, filterable order list, one order's header with its
 * lines, a customer lookup for filter boxes, and an order rendered as a PDF. Each action opens its
 * own SqlConnection from the accessor's connection string and calls data extension methods on it.
 * Any exception is logged and turned into a 500 with a fixed error code. When the caller's token
 * carries a client id, the list is pinned to that client, and detail and PDF requests are checked
 * against the document's owning client. The PDF path loads an HTML template from disk, fills a
 * context from the header, lines and notes, renders it with Scriban, sanitizes the HTML and
 * converts it to PDF bytes.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Services;
using EnlaceComercialPro.Infrastructure;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;
using Microsoft.Extensions.Logging;
using Scriban;
using Ganss.Xss;
using System.Security.Claims;
using System.Text.Json;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

/// <summary>
/// REST API para el módulo Pedidos SDK: listado paginado, detalle,
/// filtro de clientes y PDF del pedido.
/// Respuestas { ok, ... } con errores opacos { ok=false, error="request_failed" }.
/// </summary>
[ApiController]
[Route("api/pedidos-sdk")]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_PEDIDOS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("PedidosSDK", "FacturasSDK")]
public partial class PedidosSDKController : ControllerBase
{
    private const int DOC_TYPE_PEDIDO = 2;

    /// <summary>
    /// Template that Pdf uses when the header row's template path is null or DBNull.
    /// </summary>
    private const string FALLBACK_TEMPLATE = @"C:\Compac\ComercialSP\Formatos\Modelo_Venta_Pro.htm";

    private readonly IConnectionStringAccessor _csAccessor;
    private readonly ILogger<PedidosSDKController> _logger;

    /// <summary>
    /// Evaluated on every access, so each action reads the IBC connection string from the accessor
    /// at the moment it opens its connection.
    /// </summary>
    private string _connectionString => _csAccessor.GetConexionIBC();

    public PedidosSDKController(IConnectionStringAccessor csAccessor, ILogger<PedidosSDKController> logger)
    {
        _csAccessor = csAccessor;
        _logger = logger;
    }

    // =====================================================================
    //  GET /api/pedidos-sdk/listar   (?page, ?size, ?from, ?to, ?clienteId,
    //                                  ?folio, ?search)
    // =====================================================================
    [HttpGet("listar")]
    public async Task<IActionResult> Listar(
        int page = 1,
        int size = 50,
        string? from = null,
        string? to = null,
        long? clienteId = null,
        string? folio = null,
        string? search = null)
    {
        // Multi-cliente defensivo: si el token trae ClienteId lo forzamos contra la query.
        var jwtCid = User.GetClienteId();
        // A client id in the token replaces any clienteId sent in the query string, so a
        // client-bound caller can only list its own orders. Callers without one may filter by any
        // client or by none.
        if (jwtCid.HasValue) clienteId = jwtCid.Value;

        try
        {
            using var db = new SqlConnection(_connectionString);
            // Size is clamped to 1..200 and a page below 1 counts as 1. For example, page=3 and
            // size=500 give size 200 and offset 400, and page=0 with size=0 gives size 1 and
            // offset 0. The response echoes the clamped size but the page as sent.
            size = Math.Clamp(size, 1, 200);
            var offset = Math.Max(0, (Math.Max(page, 1) - 1) * size);
            var desde = TryParseDate(from);
            var hasta = TryParseDate(to);
            // Moves the end date to 23:59:59 of that day, so orders timed at any point during it
            // are still inside the range.
            if (hasta.HasValue) hasta = hasta.Value.Date.AddDays(1).AddSeconds(-1);
            // A null folio or search becomes an empty string before escaping, so the query always
            // receives a non-null pattern value.
            var (rows, total) = await db.ObtenerListaAsync(
                offset,
                size,
                desde,
                hasta,
                clienteId,
                EscaparLike(folio ?? ""),
                EscaparLike(search ?? ""));
            return Ok(new { ok = true, total, page, size, items = rows });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "PedidosSDK.Listar fallo");
            return StatusCode(500, new { ok = false, error = "request_failed" });
        }
    }

    /// <summary>
    /// Returns 0 for null, DBNull, or any value Convert.ToDecimal rejects, so a bad column never
    /// throws.
    /// </summary>
    private static decimal ToDec(object? v)
    {
        if (v == null || v is DBNull) return 0m;
        try { return Convert.ToDecimal(v); } catch { return 0m; }
    }

    private static string StringOrEmpty(object? v) => v?.ToString() ?? "";

    /// <summary>
    /// Escapa metacaracteres de LIKE para evitar que el usuario use
    /// comodines arbitrarios en búsquedas del cliente.
    /// </summary>
    private static string EscaparLike(string s)
    {
        // Doubles the pipe first, so the pipes added by the later replacements are not doubled
        // again. For example, "50%_a" becomes "50|%|_a" and "a|b" becomes "a||b".
        return s.Replace("|", "||")
                .Replace("%", "|%")
                .Replace("_", "|_")
                .Replace("[", "|[");
    }

    /// <summary>
    /// Helper: retorna el CLIEN_ID asociado al documento (-1 si no hay cliente
    /// asignado o el documento no existe). Se usa en Detalle/Pdf para validar
    /// pertenencia sin duplicar el SELECT en cada endpoint.
    /// </summary>
    private static async Task<long> ClienteDelDocumentoAsync(SqlConnection db, long id)
    {
        var cid = await db.ObtenerClienteDelDocumentoAsync(id);
        // The -1 sentinel covers a missing document and a document with no client. Either one
        // fails the equality check against the token's client id unless that id is itself -1.
        return cid ?? -1L;
    }

    private static DateTime? TryParseDate(string? s)
    {
        if (string.IsNullOrWhiteSpace(s)) return null;
        // Tries the exact yyyy-MM-dd form with the invariant culture first. Only then does it fall
        // back to a parse in the current culture, so other formats may be read differently per
        // server culture.
        if (DateTime.TryParseExact(s, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, out var d)) return d;
        if (DateTime.TryParse(s, out d)) return d;
        return null;
    }

    // =====================================================================
    //  GET /api/pedidos-sdk/detalle/{id}
    // =====================================================================
    [HttpGet("detalle/{id:long}")]
    public async Task<IActionResult> Detalle(long id)
    {
        try
        {
            var jwtCid = User.GetClienteId();

            using var db = new SqlConnection(_connectionString);
            var row = await db.ObtenerDetallePedidoAsync(id);
            // Existence is checked before ownership, so a client-bound caller gets 404 for a
            // missing id and 403 (Forbid) for another client's order.
            if (row == null) return NotFound(new { ok = false, error = "not_found" });

            if (jwtCid.HasValue)
            {
                var ownerCid = await ClienteDelDocumentoAsync(db, id);
                if (ownerCid != jwtCid.Value) return Forbid();
            }

            // Lines are fetched only after the ownership check passes.
            var lineas = await db.ObtenerLineasPedidoAsync(id);

            return Ok(new { ok = true, header = row, items = lineas });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "PedidosSDK.Detalle({Id}) fallo", id);
            return StatusCode(500, new { ok = false, error = "request_failed" });
        }
    }

    // =====================================================================
    //  GET /api/pedidos-sdk/clientes-filter?q=
    //  Lista de clientes para el typeahead de filtro.
    // =====================================================================
    [HttpGet("clientes-filter")]
    public async Task<IActionResult> ClientesFilter(string? q)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // A null q is sent as an empty escaped string. No minimum length is enforced here.
            var rows = await db.ObtenerClientesFiltroAsync(EscaparLike(q ?? ""));

            return Ok(rows);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "PedidosSDK.ClientesFilter fallo");
            // Unlike the other actions, success returns the bare rows and failure omits the ok
            // flag.
            return StatusCode(500, new { error = "request_failed" });
        }
    }

    // =====================================================================
    //  Utilidades
    // =====================================================================

    private static (string mod, string folio) SplitFolio(string docFolio)
    {
        // Null or empty input yields two empty parts.
        if (string.IsNullOrEmpty(docFolio)) return ("", "");
        int i = 0;
        while (i < docFolio.Length && char.IsLetter(docFolio[i])) i++;
        // Splits at the first non-letter. "AB123" gives ("AB","123"), "123" gives ("","123"), and
        // "A1B" gives ("A","1B") because the scan stops at the first digit.
        return i == 0
            ? ("", docFolio)
            : (docFolio[..i], docFolio[i..]);
    }

    // =====================================================================
    //  GET /api/pedidos-sdk/pdf/{id}
    // =====================================================================
    [HttpGet("pdf/{id:long}")]
    public async Task<IActionResult> Pdf(long id)
    {
        try
        {
            var jwtCid2 = User.GetClienteId();
            // Ownership is checked first on a separate connection. For another client's document
            // the answer is 404, the same as for a missing one, rather than 403.
            if (jwtCid2.HasValue)
            {
                using var dbCheck = new SqlConnection(_connectionString);
                var ownerCid = await ClienteDelDocumentoAsync(dbCheck, id);
                if (ownerCid != jwtCid2.Value) return NotFound(new { ok = false, error = "not_found" });
            }

            using var db = new SqlConnection(_connectionString);
            var hdr = await db.ObtenerHeaderPedidoPdfAsync(id);
            if (hdr == null) return NotFound(new { ok = false, error = "not_found" });

            // A header template path that is null or DBNull falls back to FALLBACK_TEMPLATE.
            var templatePath = (hdr.templatePath == null || hdr.templatePath == DBNull.Value)
                ? FALLBACK_TEMPLATE
                : hdr.templatePath.ToString()!;
            // The file is checked for existence and then read in its own try. Both failures report
            // template_missing with the path and skip any further queries.
            if (!System.IO.File.Exists(templatePath))
            {
                _logger.LogError("PedidosSDK.Pdf id={Id} template no existe: {Path}", id, templatePath);
                return StatusCode(500, new { ok = false, error = "template_missing", path = templatePath });
            }
            string tmpl;
            try { tmpl = await System.IO.File.ReadAllTextAsync(templatePath); }
            catch (Exception ex)
            {
                _logger.LogError(ex, "PedidosSDK.Pdf id={Id} no pudo leer template: {Path}", id, templatePath);
                return StatusCode(500, new { ok = false, error = "template_missing", path = templatePath });
            }

            var partidas = await db.ObtenerPartidasPedidoPdfAsync(id);
            var obs = await db.ObtenerObservacionesPedidoPdfAsync(id);

            // Keys are case-insensitive, so template variables need not match this casing. Every
            // EMIS_ field except the name is a fixed empty string, and DOC_SERIE joins series and
            // folio while DOC_FOLIO holds the folio alone.
            var ctx = new Dictionary<string, object?>(StringComparer.OrdinalIgnoreCase)
            {
                ["EMIS_NOMBRE"]    = hdr.emisor ?? "",
                ["EMIS_RFC"]       = "",
                ["EMIS_CALLE"]    = "",
                ["EMIS_NOEXT"]    = "",
                ["EMIS_NOINT"]    = "",
                ["EMIS_COLONIA"]  = "",
                ["EMIS_MUNICIPIO"] = "",
                ["EMIS_ESTADO"]    = "",
                ["EMIS_PAIS"]      = "",
                ["EMIS_CP"]        = "",
                ["CF_EMISOR"]      = "",
                ["DOC_SERIE"]           = $"{hdr.series}{hdr.folio}",
                ["DOC_FOLIO"]           = hdr.folio ?? "",
                ["DOC_FECHA"]          = hdr.fechaDoc,
                ["DOC_MONEDA"]         = hdr.moneda,
                ["DOC_TOTAL"]          = hdr.total,
                ["DOC_NETO"]           = hdr.neto,
                ["DOC_SUBTOTAL"]       = hdr.subtotal,
                ["DOC_TOTAL_IMP"]      = hdr.totalImp,
                ["DOC_DESCUENTO"]      = hdr.descuento,
                ["DOC_TOT_LETRA"]      = hdr.totLetra,
                ["DOC_REFER"]              = hdr.referencia,
                ["DEST_ATENDIDO"]         = hdr.atendido,
                ["DEST_ATENDIDO_DESC"]    = hdr.atendidoDesc,
                ["DEST_ATENDIDO_CORREO"]  = hdr.atendidoCorreo,
                ["CR_BANCO"]        = hdr.bancoNombre,
                ["CR_NUMERO"]       = hdr.bancoNumero,
                ["CR_SUCURSAL"]     = hdr.bancoSucursal,
                ["CR_CUENTAMAN"]    = hdr.bancoCuenta,
                ["CR_ABA"]          = hdr.bancoAba,
                ["CR_CLABE"]        = hdr.bancoClabe,
                ["CR_TARJETA_USER"] = hdr.tarjetaUsers,
                ["DEST_NOMBRE"]            = hdr.destNombre,
                ["DEST_RFC"]               = hdr.destRfc,
                ["DEST_DOMICILIO_ENVIO"]   = hdr.destDomicilioEnvio,
                ["DEST_CIUDAD_ENVIO"]      = hdr.destCiudadEnvio,
            };

            var destOriginal = await db.ObtenerDestinatarioPedidoAsync(id);

            // Sets the destination fields in this order of precedence: the order's own recipient
            // row first, then the fallback lookup by cxcId when that id is present. Otherwise the
            // header's DEST_ values set above stay in place.
            if (destOriginal != null)
            {
                ctx["DEST_NOMBRE"]            = destOriginal.nombre ?? "";
                ctx["DEST_RFC"]               = destOriginal.rfc ?? "";
                ctx["DEST_DOMICILIO_ENVIO"]   = destOriginal.domicilioEnvio ?? "";
                ctx["DEST_CIUDAD_ENVIO"]      = destOriginal.ciudadEnvio ?? "";
            }
            else if (hdr.cxcId != null && hdr.cxcId != DBNull.Value)
            {
                var destFaltante = await db.ObtenerDestinatarioFallbackPedidoAsync(Convert.ToInt64(hdr.cxcId));
                if (destFaltante != null)
                {
                    ctx["DEST_NOMBRE"]            = destFaltante.nombre ?? "";
                    ctx["DEST_RFC"]               = destFaltante.rfc ?? "";
                    ctx["DEST_DOMICILIO_ENVIO"]   = destFaltante.domicilioEnvio ?? "";
                    ctx["DEST_CIUDAD_ENVIO"]      = destFaltante.ciudadEnvio ?? "";
                }
            }

            // The same lines and notes lists are exposed under two names each, so templates using
            // either name render them.
            ctx["PARTIDAS"] = partidas;
            ctx["PRODUCTOS"] = partidas;
            ctx["OBS"] = obs;
            ctx["OBSERVACIONES"] = obs;

            // The patcher's output replaces the template text, and its messages are logged as
            // warnings.
            tmpl = EnlaceSuite.Shared.TemplateHistorialPatcher.AplicarCoalescing(tmpl, msg => _logger.LogWarning(msg));

            // Rewrites a tag such as "{{ end FINAL; ~}}", in any case and spacing, into "{{
            // 'final' }}", which prints the literal text final instead of closing a block.
            tmpl = System.Text.RegularExpressions.Regex.Replace(
                tmpl,
                @"\{\{\s*end\s+FINAL\s*;\s*~\}\}",
                "{{ 'final' }}",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            string html;
            try
            {
                var parsed = Template.Parse(tmpl);
                // Parse errors are joined with "; " and only logged. The caller gets just
                // template_parse_error.
                if (parsed.HasErrors)
                {
                    var msg = string.Join("; ", parsed.Messages.Select(m => m.Message));
                    _logger.LogError("PedidosSDK.Pdf id={Id} parse errors: {Msg}", id, msg);
                    return StatusCode(500, new { ok = false, error = "template_parse_error" });
                }
                html = parsed.Render(ctx);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "PedidosSDK.Pdf id={Id} render fallo", id);
                return StatusCode(500, new { ok = false, error = "render_failed" });
            }

            var sanitizer = new HtmlSanitizer();
            // Sanitizes after rendering, so values inserted from database fields pass through the
            // sanitizer along with the template markup.
            html = sanitizer.Sanitize(html);

            var pdfBytes = EnlaceCompac.Imprimir.GenerarPdfDeHtml(html);

            // An inline disposition asks the browser to show the PDF rather than download it.
            Response.Headers["Content-Disposition"] = "inline";
            return File(pdfBytes, "application/pdf");
        }
        catch (IndexOutOfRangeException ioor)
        {
            // Catches any IndexOutOfRangeException that the inner handlers did not, including one
            // thrown during PDF generation, and reports it as pdf_generation_failed.
            _logger.LogError(ioor, "PedidosSDK.Pdf id={Id} PdfGeneration falló: {Msg}", id, ioor.Message);
            return StatusCode(500, new { ok = false, error = "pdf_generation_failed" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "PedidosSDK.Pdf id={Id} fallo", id);
            return StatusCode(500, new { ok = false, error = "request_failed" });
        }
    }
}
