/*
 * Serves the internal sales-document endpoints: a paged, filtered list of sales, one sale's header
 * and lines, client suggestions for the list filter, and the printable sale document built by an
 * external report service. Every endpoint opens its own SQL connection per request. The list,
 * detail and print endpoints resolve the caller's client from the JWT unless the user is excluded.
 * Detail and print first confirm the document exists, then compare its CompacID with that client
 * before returning anything. LIKE-based filters are escaped before they reach the query helpers.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Security.Claims;
using System.Threading.Tasks;
using Dapper;
using SynoBex.Filters;
using SynoBex.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace SynoBex.Modulos.Ventas.Controllers
{
    /// <summary>
    /// Endpoints del módulo SDK Ventas (listado y detalle de documentos de venta IBC).
    /// Lectura sobre el modelo/IBC real; requiere que el SDK esté aprobado y activo.
    /// </summary>
    [Route("api/ventas-sdk")]
    [ApiController]
    [Authorize(Policy = "Interno")]
    [RequiresModule("MOD_VENTAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    [RequiresPermission("VentasSDK", "PedidosSDK", "FacturasSDK")]
    public partial class VentasSDKController : ControllerBase
    {
        /// <summary>
        /// Restricts the folio lookup in Pdf to VENTA rows of this DOC_TYPE, so an id of another
        /// document type answers 404.
        /// </summary>
        private const int DOC_TYPE_VENTA = 2;
        /// <summary>
        /// Used when no active Empresa row has a non-empty FormatoReportePDF. Only its directory is
        /// ever sent, because the template file name is fixed in the query string.
        /// </summary>
        private const string FALLBACK_TEMPLATE = @"C:\Compac\ComercialSP\Formatos\Modelo_Venta_Pro.htm";

        private readonly IConnectionStringAccessor _csAccessor;
        private readonly ILogger<VentasSDKController> _logger;

        /// <summary>
        /// Re-read from the accessor on every access, so each request's new connection uses
        /// whatever the accessor returns at that moment.
        /// </summary>
        private string _connectionString => _csAccessor.GetConexionIBC();

        public VentasSDKController(IConnectionStringAccessor csAccessor, ILogger<VentasSDKController> logger)
        {
            _csAccessor = csAccessor;
            _logger = logger;
        }

        // -----------------------------------------------------------------
        // GET /api/ventas-sdk/listar
        // Query: page, size, from, to, clienteId, folio, search
        // -----------------------------------------------------------------
        [HttpGet("listar")]
        public async Task<IActionResult> Listar(
            int page = 1, int size = 50,
            string? from = null, string? to = null, long? clienteId = null,
            string? folio = null, string? search = null)
        {
            // The query's clienteId survives only when the user is excluded or carries no client
            // claim; otherwise the claim overwrites it.
            try
            {
                // Defensa en profundidad: el claim clienteId del JWT (CAja) manda.
                clienteId = SynoBex.Filters.RequiresClienteActivoAttribute.IsExcluido(User)
                    ? clienteId
                    : SynoBex.Filters.RequiresClienteActivoAttribute.ClaimClienteIdOrNull(User) ?? clienteId;
                using var db = new SqlConnection(_connectionString);

                // Size is clamped to 10–200 and a page below 1 counts as page 1: size 500 becomes
                // 200, and page 3 with size 50 gives offset 100.
                var sizeSafe = Math.Clamp(size, 10, 200);
                var offset = Math.Max(0, page - 1) * sizeSafe;

                DateTime? fromDate = TryParseDate(from);
                DateTime? toDate = TryParseDate(to);
                // Makes the upper bound inclusive of the whole day: a plain date becomes 23:59:59
                // of that same day.
                if (toDate.HasValue) toDate = toDate.Value.Date.AddDays(1).AddSeconds(-1);

                // A null folio or search becomes an empty string, and LIKE wildcards are escaped
                // so the user's characters match literally.
                var (items, total) = await ListarComunAsync(db, offset, sizeSafe, fromDate, toDate,
                    clienteId, EscaparLike(folio ?? ""), EscaparLike(search ?? ""));

                // Echoes the requested page but the clamped size, so the client can see the size
                // that was actually applied.
                return Ok(new { ok = true, total, page, size = sizeSafe, items });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error listando ventas SDK");
                return StatusCode(500, new { ok = false, error = "Error interno del servidor" });
            }
        }

        // -----------------------------------------------------------------
        // GET /api/ventas-sdk/detalle/{id}
        // Cabecera + partidas. Verifica que la Venta sea de este cliente
        // (filtro por DocJDE/CompacID) antes de devolver nada.
        // -----------------------------------------------------------------
        [HttpGet("detalle/{id:long}")]
        public async Task<IActionResult> Detalle(long id)
        {
            try
            {
                // Defensa en profundidad: claim clienteId del JWT (CAja) manda.
                // Además se verifica que la Venta sea de ese cliente antes de
                // devolver nada (filtro por DocJDE/CompacID).
                var cliClaim = SynoBex.Filters.RequiresClienteActivoAttribute.IsExcluido(User)
                    ? null
                    : SynoBex.Filters.RequiresClienteActivoAttribute.ClaimClienteIdOrNull(User);
                using var db = new SqlConnection(_connectionString);

                // The header is loaded first, so a missing sale answers 404 before any ownership
                // comparison is made.
                var cab = await DetalleCabeceraAsync(db, id);
                if (cab == null)
                    return NotFound(new { ok = false, error = "Venta no encontrada" });

                // ClienteDelDocumentoAsync yields -1 when no CompacID is found, so such a sale is
                // refused for any claimed client other than -1.
                if (cliClaim.HasValue
                    && cliClaim.Value != await ClienteDelDocumentoAsync(db, id))
                    return Forbid();

                // Lines are queried only after the existence and ownership checks have passed.
                var items = await DetallePartidasAsync(db, id);

                return Ok(new { ok = true, header = cab, items });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error obteniendo detalle de venta {Id}", id);
                return StatusCode(500, new { ok = false, error = "Error interno del servidor" });
            }
        }

        // -----------------------------------------------------------------
        // GET /api/ventas-sdk/clientes-filter?q=  — autocomplete de clientes
        // reales del IBC para el filtro del listado de facturas.
        // -----------------------------------------------------------------
        [HttpGet("clientes-filter")]
        public async Task<IActionResult> ClientesFilter(string? q)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // A null q becomes an empty string before escaping.
                var items = await ClientesFiltroAsync(db, EscaparLike(q ?? ""));
                return Ok(items);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error buscando clientes del filtro");
                return StatusCode(500, new { error = "Error interno del servidor" });
            }
        }

        // -----------------------------------------------------------------
        // GET /api/ventas-sdk/pdf/{id}
        // Genera el documento con la plantilla compartida Modelo_Venta_Pro.htm.
        // -----------------------------------------------------------------
        [HttpGet("pdf/{id:long}")]
        public async Task<IActionResult> Pdf(long id)
        {
            try
            {
                // Claim clienteId del JWT (CAja) manda: el documento debe ser
                // de ese cliente (filtro por DocJDE/CompacID).
                var cliClaim = SynoBex.Filters.RequiresClienteActivoAttribute.IsExcluido(User)
                    ? null
                    : SynoBex.Filters.RequiresClienteActivoAttribute.ClaimClienteIdOrNull(User);
                using var db = new SqlConnection(_connectionString);
                // Existence is judged by the folio: a row whose DOC_FOLIO is null or blank is
                // treated as not found.
                var docFolio = await db.ExecuteScalarAsync<string>(
                    "SELECT TOP 1 DOC_FOLIO FROM dbo.VENTA WITH (NOLOCK) WHERE DOC_ID = @id AND DOC_TYPE = @dt",
                    new { id, dt = DOC_TYPE_VENTA });
                if (string.IsNullOrWhiteSpace(docFolio))
                    return NotFound(new { success = false, message = "Documento no encontrado" });

                // Same ownership rule as Detalle, applied only after the document is known to
                // exist.
                if (cliClaim.HasValue
                    && cliClaim.Value != await ClienteDelDocumentoAsync(db, id))
                    return Forbid();

                // Trimmed before splitting, so surrounding spaces never reach the prefix or folio.
                var (series, folio) = SplitFolio(docFolio.Trim());

                // Takes the first active company ordered by RazonSocial. NULLIF turns an empty
                // path into the fallback, and if no company row exists the scalar is null and the
                // fallback is applied below.
                var rutaTemplate = await db.ExecuteScalarAsync<string>(
                    @"SELECT TOP 1 ISNULL(NULLIF(FormatoReportePDF,''), @fb)
                      FROM dbo.Empresa WITH (NOLOCK)
                      WHERE Status = 'A'
                      ORDER BY RazonSocial",
                    new { fb = FALLBACK_TEMPLATE });

                // Only the directory is kept, because the service receives the folder and the file
                // name separately.
                var ruta = System.IO.Path.GetDirectoryName(rutaTemplate ?? FALLBACK_TEMPLATE);

                // An empty parsed collection is used so that ToString produces a URL-encoded query
                // string.
                var qs = System.Web.HttpUtility.ParseQueryString(string.Empty);
                qs["empresa"] = "0";
                qs["template"] = "Modelo_Venta_Pro.htm";
                qs["ruta"] = ruta ?? @"C:\Compac\ComercialSP\Formatos";
                qs["prefijo"] = series;
                qs["folio"] = folio;
                qs["impresora"] = "";
                qs["usuario"] = "<REPORT_USER>";
                qs["password"] = "<REPORT_PASSWORD>";
                qs["editar"] = "0";
                qs["vista"] = "-1";
                qs["salida"] = "-1";
                qs["tripticos"] = "0";
                qs["txtRefacturacion"] = "";

                var baseUrl = _csAccessor.GetGenerarReporteCompacV2Url();

                var url = $"{baseUrl}?{qs}";
                // Only the base URL is logged, which keeps the query string with the user and
                // password values out of the log.
                _logger.LogInformation("GenerarReporteCompacV2 URL: {Url}", baseUrl);
                // A timeout or connection failure throws and ends in the catch block's 500
                // response.
                using var http = new HttpClient { Timeout = TimeSpan.FromSeconds(60) };
                var resp = await http.GetAsync(url);
                var html = await resp.Content.ReadAsStringAsync();

                // A non-success status or a blank body are both reported as the same 500 error.
                if (!resp.IsSuccessStatusCode || string.IsNullOrWhiteSpace(html))
                    return StatusCode(500, new { success = false, message = "Error generando el reporte (SP)." });

                // The report service's HTML is returned unchanged as text/html.
                return Content(html, "text/html; charset=utf-8");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error generando PDF de venta {Id}", id);
                // Unlike the other endpoints, this error response carries the exception message
                // under detalles.
                return StatusCode(500, new { success = false, detalles = ex.Message });
            }
        }

        // -----------------------------------------------------------------
        // Helpers
        // -----------------------------------------------------------------
        private static decimal ToDec(object? v)
        {
            // Null and DBNull map to 0, and so does any value that Convert.ToDecimal rejects, so
            // callers never see a conversion exception.
            if (v == null || v == DBNull.Value) return 0m;
            try { return Convert.ToDecimal(v); } catch { return 0m; }
        }

        private static string StringOrEmpty(object? v) => v?.ToString() ?? "";

        /// <summary>
        /// The bracket is escaped first so the brackets added by later replacements are not escaped
        /// again: "10%_a" becomes "10[%][_]a".
        /// </summary>
        private static string EscaparLike(string s) =>
            s.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]").Replace("^", "[^]");

        /// <summary>CompacID del documento; -1 si no se encuentra.</summary>
        private static async Task<long> ClienteDelDocumentoAsync(SqlConnection db, long id) =>
            await DocCompacIdAsync(db, id) ?? -1;

        private static DateTime? TryParseDate(string? s)
        {
            // A blank input means no bound.
            if (string.IsNullOrWhiteSpace(s)) return null;
            // The compact yyyyMMdd form is tried first with the invariant culture. Any other form
            // falls back to DateTime.TryParse with the current culture, and an unparsable value
            // also gives null.
            if (DateTime.TryParseExact(s, "yyyyMMdd",
                System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.None, out var d))
                return d;
            return DateTime.TryParse(s, out var d2) ? d2 : (DateTime?)null;
        }

        /// <summary>Parte "PREFIJO-FOLIO" en prefijo y folio numérico.</summary>
        private static (string prefijo, string folio) SplitFolio(string docFolio)
        {
            // The prefix is every character before the first digit, separators included: "FA-1234"
            // gives ("FA-", "1234").
            if (string.IsNullOrWhiteSpace(docFolio)) return ("", "");
            int i = 0;
            while (i < docFolio.Length && !char.IsDigit(docFolio[i])) i++;
            // An all-digit folio has no prefix. A folio with no digits at all returns the whole
            // string as prefix and an empty folio.
            if (i == 0) return ("", docFolio);
            return (docFolio[..i], docFolio[i..]);
        }

    }
}
