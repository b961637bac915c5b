/*
 * Serves the invoice XML download and supplies the date, error and user helpers used for bank
 * reconciliation. A download request first looks for the invoice by trying three sources in turn:
 * a UUID search of file names across directory roots, a file-name search keyed by the factura_id
 * found in the documentos table, and stored content in the database. The matched documentos row is
 * then checked with DocTimbradoOKAsync before any file is returned. The date helpers turn explicit
 * dates, or a year and month, into an inclusive range of at most ConcMaxDiasRango days. The
 * remaining helpers classify duplicate-key SqlExceptions, choose the acting user name, and tell
 * internal users from external ones.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Repositories;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Models;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.RateLimiting; // 🚀 Limitador de rutas pesadas
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    [Authorize(Policy = "Interno")]
    [RequiresPermission("ConsultarEstado.*", RolesAdicionales = "Finanzas")]
    [ApiController]
    [RequiresModule("MOD_FINANZAS", "MOD_FINANCIERO")] // Control de acceso por módulo
    public partial class FinanzasController : Controller
    {
        /// <summary>
        /// Upper bound, in days, that TryRangoFechasConciliacion checks against the difference
        /// between the end and the start of a range.
        /// </summary>
        private const int ConcMaxDiasRango = 366;
        private const int ConcMaxFilas = 5000;
        private const int ConcMaxLote = 500;
        private const int ConcModuloCobrosCliente = 248;

        private readonly IConnectionStringAccessor _connectionStringAccessor;
        /// <summary>
        /// Read from the RutaDocumentosXml setting in the constructor and passed to
        /// DocTimbradoOKAsync; IConfiguration returns null here when the key is absent.
        /// </summary>
        private readonly string _rutaDocumentosXml;
        private readonly IDashboardRepository _dashboardRepository;
        private readonly ILogger<FinanzasController> _logger;
        private readonly IConfiguration _config;

        /// <summary>
        /// Returns null at once when folio, documentId and operacionId are all missing. A folio
        /// that is not a GUID makes the first search find nothing, so control moves on to the
        /// id-based searches.
        /// </summary>
        private static async Task<EnlaceComercialPro.Modulos.Finanzas.Modelos.CfdiRef?> ResolverCfdiAsync(SqlConnection db, string? folio, long? documentId, long? operacionId)
        {
            if (!documentId.HasValue && !operacionId.HasValue && string.IsNullOrWhiteSpace(folio)) return null;
            var raices = await RaicesCfdiAsync(db);
            // The folio is treated as a UUID. A file found in any root ends the search, even when
            // only one of the XML and the PDF exists.
            string? xml = BuscarCfdiPorUuid(raices, folio, "xml");
            string? pdf = BuscarCfdiPorUuid(raices, folio, "pdf");
            if (xml != null || pdf != null)
                return new EnlaceComercialPro.Modulos.Finanzas.Modelos.CfdiRef { Xml = xml, Pdf = pdf };

            if (documentId.HasValue || operacionId.HasValue)
            {
                try
                {
                    // Picks the documentos row by documentId when one is given, otherwise by the
                    // active payment for operacionId. Rows in estado 3 or 4 sort first, then the
                    // newest id. A missing row or a null factura_id becomes 0, which skips the
                    // file search below.
                    long rzIdPorFactura = (await db.QueryAsync<long?>(
                        "SELECT TOP (1) factura_id FROM dbo.documentos WHERE " +
                        "(@d IS NOT NULL AND id=@d) OR (@d IS NULL AND pago_id=(SELECT TOP (1) Id FROM dbo.Pagos_OpIngresos WHERE @o IS NOT NULL AND OperacionId=@o AND EsActivo=1)) " +
                        "ORDER BY CASE WHEN estado IN (3,4) THEN 0 ELSE 1 END, id DESC", new { d = documentId, o = operacionId })).FirstOrDefault() ?? 0L;
                    if (rzIdPorFactura > 0)
                    {
                        // With factura_id 1234, the XML pattern becomes *_Id1234_OF.*.xml and the
                        // PDF pattern becomes *_Id1234_OF.*.pdf.
                        string pat = $"*_Id{rzIdPorFactura}_OF.*";
                        string? xmlF = null, pdfF = null;
                        foreach (string raiz in raices)
                        {
                            if (!Directory.Exists(raiz)) continue;
                            // The ??= operator keeps the first match, so earlier roots win, and
                            // the loop stops as soon as both kinds of file are found.
                            xmlF ??= Directory.EnumerateFiles(raiz, pat + ".xml", SearchOption.TopDirectoryOnly).FirstOrDefault();
                            pdfF ??= Directory.EnumerateFiles(raiz, pat + ".pdf", SearchOption.TopDirectoryOnly).FirstOrDefault();
                            if (xmlF != null && pdfF != null) break;
                        }
                        if (xmlF != null || pdfF != null)
                            return new EnlaceComercialPro.Modulos.Finanzas.Modelos.CfdiRef { Xml = xmlF, Pdf = pdfF };
                    }
                }
                catch { }
            }

            // Último recurso: último TFD1 publicado en Documents_Tables para ese oficio.
            try
            {
                // Only documentId feeds this query; with just operacionId, @d is null and no row
                // comes back. When no row is found the tuple is default, so both parts are null
                // and the method falls through to return null.
                var tfd = await db.QueryFirstOrDefaultAsync<(string X, string P)>(@"
                    SELECT TOP (1) dt.xml_documento AS X, dt.pdf_documento AS P
                    FROM (SELECT TOP (1) r.Id FROM dbo.FFP_Documentos r WHERE @d IS NOT NULL AND r.Id=@d ORDER BY r.Id DESC) q
                    CROSS APPLY (SELECT r.Id, r.tipo_documento_id, r.numero_documento
                                 FROM dbo.FFP_Documentos r WHERE r.EsActivo=1 AND r.TimbradoEstado IN ('publicado','error_timbrado')
                                   AND r.tipo_documento_id=41
                                   AND r.numero_documento IN (
                                       SELECT b.numero_documento FROM dbo.FFP_Documentos b WHERE b.Id=q.Id)
                                 ) x
                    JOIN dbo.Documents_Tables dt ON dt.tipo_documento = x.tipo_documento_id AND dt.numero_documento = x.numero_documento
                    JOIN dbo.FFP_Documentos_Documents m ON m.Documents_Tables_Id = dt.Id
                    WHERE m.Documents_Tables_Id = x.Id AND (dt.xml_documento IS NOT NULL OR dt.pdf_documento IS NOT NULL)
                    ORDER BY dt.Id DESC", new { d = documentId });
                if (tfd.X != null || tfd.P != null)
                    return new EnlaceComercialPro.Modulos.Finanzas.Modelos.CfdiRef { Xml = tfd.X, Pdf = tfd.P };
            }
            catch { }
            return null;
        }

        // Raíces de árbol-CFDI bajo F:\SERVICIOS AL COMERCIO\FACTURACION CCP: la ruta directa (defecto de la app,
        // ANTES del fallback a SQL) y el mirror publicado por el conciliador FFP (ffp_configuracion FFP_RUTA_OFICIOS).
        private static async Task<List<string>> RaicesCfdiAsync(SqlConnection db)
        {
            // The fixed root is always first in the list, so it is searched before any configured
            // root.
            var raices = new List<string> { @"F:\SERVICIOS AL COMERCIO\FACTURACION CCP" };
            try
            {
                var ruta = await db.ExecuteScalarAsync<string?>("SELECT TOP(1) valor_config FROM dbo.ffp_configuracion WHERE clave_config='FFP_RUTA_OFICIOS'");
                // Duplicates are judged by exact string comparison. A failing or blank lookup
                // leaves the list unchanged.
                if (!string.IsNullOrWhiteSpace(ruta) && !raices.Contains(ruta)) raices.Add(ruta);
            }
            catch { }
            try
            {
                var rutaPub = await db.ExecuteScalarAsync<string?>("SELECT TOP(1) valor_config FROM dbo.FFP_Configuracion WHERE clave_config='RUTA_PUBLICACION_OFICIOS'");
                if (!string.IsNullOrWhiteSpace(rutaPub) && !raices.Contains(rutaPub)) raices.Add(rutaPub);
            }
            catch { }
            return raices;
        }

        private static string? BuscarCfdiPorUuid(IEnumerable<string> raices, string? uuid, string extension)
        {
            // The input is trimmed before parsing, so surrounding spaces are accepted. Any value
            // that is not a GUID returns null without touching the disk.
            if (string.IsNullOrWhiteSpace(uuid) || !Guid.TryParse(uuid.Trim(), out var g)) return null;
            string gu = g.ToString("D").ToUpperInvariant();
            string patron = $"*{gu}*{extension}";
            foreach (string raiz in raices)
            {
                try
                {
                    if (!Directory.Exists(raiz)) continue;
                    // The uppercase hyphenated form is tried first, then {g:D}, which formats in
                    // lowercase. The extension has no dot, so for pdf the pattern is *<UUID>*pdf.
                    // An error on one root, such as denied access, skips only that root.
                    string? hit = Directory.EnumerateFiles(raiz, patron, SearchOption.TopDirectoryOnly).FirstOrDefault()
                            ?? Directory.EnumerateFiles(raiz, $"*{g:D}*{extension}", SearchOption.TopDirectoryOnly).FirstOrDefault();
                    if (hit != null) return hit;
                }
                catch { }
            }
            return null;
        }

        [HttpGet("/api/EnlaceComercialPro/factura-xml/{folio}")]
        [EnableRateLimiting("HeavyDownloadPolicy")]
        public async Task<IActionResult> GetFacturaXml(string folio, [FromQuery] long? documentId, [FromQuery] long? operacionId)
        {
            try
            {
                // Dapper opens the closed connection when needed, and the using statement disposes
                // it when the action ends.
                using var db = new SqlConnection(_connectionString);
                // Resolution runs before the acceptance check, but its result is used only if the
                // check does not return early.
                var cfdi = await ResolverCfdiAsync(db, folio, documentId, operacionId);
                if (documentId.HasValue || operacionId.HasValue)
                {
                    // Repeats the documentos lookup from ResolverCfdiAsync but selects the row Id
                    // instead of factura_id, because that Id is what DocTimbradoOKAsync receives.
                    long nd = (await db.QueryAsync<long?>(
                        "SELECT TOP (1) Id FROM dbo.documentos WHERE " +
                        "(@d IS NOT NULL AND id=@d) OR (@d IS NULL AND pago_id=(SELECT TOP (1) Id FROM dbo.Pagos_OpIngresos WHERE @o IS NOT NULL AND OperacionId=@o AND EsActivo=1)) " +
                        "ORDER BY CASE WHEN estado IN (3,4) THEN 0 ELSE 1 END, id DESC", new { d = documentId, o = operacionId })).FirstOrDefault() ?? 0L;
                    // The acceptance check runs only when an id was passed and a row matched. When
                    // nd is 0, or only a folio was given, the file is served without it.
                    if (nd > 0 && !await DocTimbradoOKAsync(this._dashboardRepository, this._logger, this._rutaDocumentosXml, nd))
                        return NotFound(new { message = "El UUID aún no se transmite o fue rechazado, cancelado, retenido o rebotado por el SAT.", recomendacion = "Si tu IT considera necesario transmitirlo manualmente, avísale al cliente o ejecútalo." });
                }
                // The whole file is read into memory and sent under its on-disk file name.
                if (cfdi?.Xml != null && System.IO.File.Exists(cfdi.Xml))
                    return File(System.IO.File.ReadAllBytes(cfdi.Xml), "application/xml", Path.GetFileName(cfdi.Xml));
                // Rebuilding the XML from database data is tried only when documentId is given.
                // Its failures are logged and end in the plain 404 below.
                if (documentId.HasValue)
                {
                    try
                    {
                        var (xmlPath, _) = await this.ReconstruirCfdiXmlDesdeBd(documentId.Value);
                        if (xmlPath != null && System.IO.File.Exists(xmlPath))
                            return File(System.IO.File.ReadAllBytes(xmlPath), "application/xml", Path.GetFileName(xmlPath));
                    }
                    catch (Exception exRec) { _logger.LogWarning(exRec, "ReconstruirCfdiXmlDesdeBd falló (DocId={DocId})", documentId); }
                }
                // This empty 404 is reached when no source produced an existing file; the catch
                // below also turns any other exception into the same response.
                return NotFound();
            }
            catch { return NotFound(); }
        }

        // Acepta desde/hasta o inicio/fin; sin fechas, año+mes definen el mes completo.
        private static bool TryRangoConciliacionCompat(string? desde, string? hasta, string? inicio, string? fin, int? anio, int? mes, out DateTime fechaIni, out DateTime fechaFin, out string? error)
        {
            // When desde and hasta are not blank, they take priority over inicio and fin.
            string? ini = !string.IsNullOrWhiteSpace(desde) ? desde : inicio;
            string? fn = !string.IsNullOrWhiteSpace(hasta) ? hasta : fin;
            // Year and month apply only when both dates are blank; if just one date is given, they
            // are ignored.
            if (string.IsNullOrWhiteSpace(ini) && string.IsNullOrWhiteSpace(fn) && anio.HasValue && mes.HasValue)
            {
                if (anio.Value < 2000 || anio.Value > 2100 || mes.Value < 1 || mes.Value > 12)
                {
                    fechaIni = default;
                    fechaFin = default;
                    error = "Año o mes inválido.";
                    return false;
                }
                var primerDia = new DateTime(anio.Value, mes.Value, 1);
                ini = primerDia.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                // The last day is the first of the next month minus one day, so month 2 of a leap
                // year yields the 1st to the 29th. These strings are parsed again by
                // TryRangoFechasConciliacion.
                fn = primerDia.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            }
            return TryRangoFechasConciliacion(ini, fn, out fechaIni, out fechaFin, out error);
        }

        // Por defecto: del mismo día del mes anterior hasta el final de hoy.
        private static bool TryRangoFechasConciliacion(string? inicio, string? fin, out DateTime fechaIni, out DateTime fechaFin, out string? error)
        {
            error = null;
            // These defaults stay for whichever bound is blank. The start becomes today minus one
            // calendar month, and the end becomes 23:59:59 today.
            fechaIni = DateTime.Today.AddMonths(-1);
            fechaFin = DateTime.Today.AddDays(1).AddSeconds(-1);
            if (!string.IsNullOrWhiteSpace(inicio))
            {
                if (!DateTime.TryParseExact(inicio.Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var ini))
                {
                    error = "Fecha de inicio inválida.";
                    return false;
                }
                fechaIni = ini;
            }
            if (!string.IsNullOrWhiteSpace(fin))
            {
                if (!DateTime.TryParseExact(fin.Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var fn))
                {
                    error = "Fecha de fin inválida.";
                    return false;
                }
                // The end date becomes inclusive up to its last second.
                fechaFin = fn.AddDays(1).AddSeconds(-1);
            }
            // A start later than today with no end fails here, because the default end is today.
            if (fechaFin < fechaIni)
            {
                error = "La fecha de fin es anterior a la fecha de inicio.";
                return false;
            }
            // A range from 1 January to 31 December spans about 365.99 days and passes; ending one
            // day later gives about 366.99 days and fails.
            if ((fechaFin - fechaIni).TotalDays > ConcMaxDiasRango)
            {
                error = $"El rango no puede exceder {ConcMaxDiasRango} días.";
                return false;
            }
            return true;
        }

        private static bool EsViolacionUnica(SqlException ex)
        {
            // 2627 and 2601 are the SQL Server error numbers for duplicate keys in a unique
            // constraint and in a unique index.
            return ex.Number == 2627 || ex.Number == 2601;
        }

        private string UsuarioConciliacion()
        {
            // The usuario claim type is matched case-insensitively. Without it the identity name
            // is used, and without both the literal sistema.
            return User?.Claims?.FirstOrDefault(c => string.Equals(c.Type, "usuario", StringComparison.OrdinalIgnoreCase))?.Value
                ?? User?.Identity?.Name
                ?? "sistema";
        }

        /// <summary>
        /// GetConexionIBC is called on every access; the value is not cached in a field.
        /// </summary>
        private string _connectionString => _connectionStringAccessor.GetConexionIBC();

        public FinanzasController(IConfiguration configuration, IConnectionStringAccessor connectionStringAccessor, IDashboardRepository dashboardRepository, ILogger<FinanzasController> logger)
        {
            _config = configuration;
            _connectionStringAccessor = connectionStringAccessor;
            _rutaDocumentosXml = configuration["RutaDocumentosXml"];
            _dashboardRepository = dashboardRepository;
            _logger = logger;
        }

        private bool EsInterno()
        {
            // An explicit tipo_usuario claim decides first. Only when that claim is missing or
            // holds another value does membership in the roles of _rolesInternosFin count.
            string? tipo = User?.FindFirst("tipo_usuario")?.Value;
            if (string.Equals(tipo, "interno", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(tipo, "externo", StringComparison.OrdinalIgnoreCase)) return false;
            return _rolesInternosFin.Any(r => User.IsInRole(r));
        }
    }
}
