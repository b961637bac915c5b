/*
 * Serves receivables downloads and lookups from SQL Server through Dapper, and holds shared static
 * helpers for text cleanup, CFDI seal checks and file paths limited to allowed roots.
 * DescargarPaquete reads a package's stored paths, keeps only files that exist and streams them
 * into a ZIP. The root helpers accept a path only if its full form starts with one of the
 * normalized roots. NombreUnicoEnZip and the root helpers rely on callers passing a name set and
 * roots already built with a trailing separator.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using Dapper;
using Scriban;
using Scriban.Runtime;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Security;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class FinanzasController : Controller
    {
        public sealed class ConciliacionDeshacerRequest
        {
            public string? Motivo { get; set; }
        }

        private sealed class ResultadoAbono
        {
            public decimal Abono { get; set; }
            public decimal MontoPago { get; set; }
            public string? Folio { get; set; }
            /// <summary>
            /// Starts at 200, so a result counts as successful unless a caller sets another status.
            /// </summary>
            public int Status { get; set; } = 200;
            public string? Error { get; set; }
        }

        // ------------------------------------------------------------------
        // GET /api/EnlaceComercialPro/facturas-pendientes-all
        //
        // Lista de facturas pendientes de pago.
        // ------------------------------------------------------------------
        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/facturas-pendientes-all")]
        public async Task<IActionResult> GetFacturasPendientes(
            [FromQuery] int? clienteId,
            [FromQuery] string? inicio,
            [FromQuery] string? fin)
        {
            try
            {
                var cs = await DbHelper.GetConnectionStringAsync();
                using (var conn = new SqlConnection(cs))
                {
                    // All three filters go to the query as given, with null for any left out. The
                    // date strings are not parsed here, so the SQL text decides how they are read.
                    var df = new DynamicParameters();
                    df.Add("clienteId", clienteId);
                    df.Add("inicio", inicio);
                    df.Add("fin",    fin);
                    var result = await conn.QueryAsync(FinanzasSql.GetPendientes,
                        df);
                    return Ok(result);
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[Error] GetFacturasPendientes");
                // The error is only logged, and the client gets a bare 500 with no body.
                return StatusCode(500);
            }
        }

        // ------------------------------------------------------------------
        // GET /api/EnlaceComercialPro/descargar-paquete/{id}
        //
        // Genera y descarga un ZIP con los archivos de un paquete:
        //   - XML de la factura (si existe)
        //   - PDF de la factura (si existe)
        //   - PDF de la orden de compra (si existe, con prefijo _OC)
        // Rate-limited (HeavyDownloadPolicy)
        // ------------------------------------------------------------------
        [EnableRateLimiting("HeavyDownloadPolicy")]
        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/descargar-paquete/{id}")]
        public async Task<IActionResult> DescargarPaquete(int id)
        {
            try
            {
                var cs = await DbHelper.GetConnectionStringAsync();
                using (var conn = new SqlConnection(cs))
                {
                    var paquete = await conn.QueryFirstOrDefaultAsync(FinanzasSql.GetPaqueteFiles,
                        new { Id = id });

                    // An unknown id stops here, before any path is resolved.
                    if (paquete == null) return NotFound(new { message = "Paquete no encontrado" });

                    var docPath = paquete.InvoiceDocStoredPath?.ToString();
                    var xmlPath = paquete.InvoiceXmlStoredPath?.ToString();
                    var ocPath  = paquete.OcPdfStoredPath?.ToString();

                    var storageRoot = ArchivoStorage.GetReceptionStorageRoot();
                    // The document path is resolved only when it is non-blank, so a blank document
                    // path stays null.
                    var invoiceDocFullPath = string.IsNullOrWhiteSpace(docPath)
                        ? null
                        : ArchivoStorage.ResolveReceptionPath(storageRoot, docPath);
                    var invoiceXmlFullPath = ArchivoStorage.ResolveReceptionPath(storageRoot, xmlPath);
                    var ocPdfFullPath = ArchivoStorage.ResolveReceptionPath(storageRoot, ocPath);

                    var files = new List<DescargaArchivo>();

                    // Each file is added only when its stored path is non-blank and the resolved
                    // file exists on disk. Files are added in this order: the XML, the invoice
                    // document, then the OC PDF.
                    if (!string.IsNullOrWhiteSpace(xmlPath) &&
                        System.IO.File.Exists(invoiceXmlFullPath))
                    {
                        files.Add(new DescargaArchivo(invoiceXmlFullPath));
                    }
                    if (!string.IsNullOrWhiteSpace(docPath) &&
                        System.IO.File.Exists(invoiceDocFullPath))
                    {
                        files.Add(new DescargaArchivo(invoiceDocFullPath));
                    }
                    if (!string.IsNullOrWhiteSpace(ocPath) &&
                        System.IO.File.Exists(ocPdfFullPath))
                    {
                        // The OC PDF goes into the archive under the explicit name "_OC.pdf" and
                        // not under its own file name.
                        files.Add(new DescargaArchivo(ocPdfFullPath, explicitName: "_OC.pdf"));
                    }

                    // A package whose rows exist but whose files are all missing gives 404 and not
                    // an empty ZIP.
                    if (files.Count == 0)
                        return NotFound(new { message = "No hay archivos disponibles" });

                    var zipBytes = await DescargaArchivosHelper.ArmarZipEstreamandoAsync(files);

                    var oc = paquete.NumeroOc?.ToString();
                    // The download name comes from the OC number, or "paquete_<id>" when that is
                    // blank. Characters that are invalid in file names become underscores, so
                    // "OC/77" yields "OC_77_archivos.zip".
                    var folio = !string.IsNullOrWhiteSpace(oc) ? oc : $"paquete_{id}";
                    foreach (var c in System.IO.Path.GetInvalidFileNameChars())
                        folio = folio.Replace(c, '_');

                    return File(zipBytes, "application/zip", $"{folio}_archivos.zip");
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[Error] DescargarPaquete");
                return StatusCode(500);
            }
        }
        
        // --- CONSTANTES ---
        static readonly decimal ConcToleranciaExacta = 0.01m;
        static readonly decimal ConcToleranciaSinNota = 1.00m;
        private static readonly string[] _rolesInternosFin = new[] { RoleNames.CEO, RoleNames.Ventas, RoleNames.Compras, RoleNames.Sistemas, RoleNames.Coordinador, RoleNames.Finanzas };

        // --- HELPERS PARA LIMPIEZA ---
        internal static string LimpiarNombreArchivo(string s) => string.IsNullOrEmpty(s) ? "" :
            s.Replace("Á", "A").Replace("É", "E").Replace("Í", "I").Replace("Ó", "O").Replace("Ú", "U");

        /// <summary>
        /// Same mapping as LimpiarNombreArchivo: accented capital vowels become plain ones, and
        /// null or empty input gives "".
        /// </summary>
        internal static string NormalizarRfc(string? s) => string.IsNullOrEmpty(s) ? "" :
            s.Replace("Á", "A").Replace("É", "E").Replace("Í", "I").Replace("Ó", "O").Replace("Ú", "U");

        /// <summary>
        /// Maps Á, É, Í and Ó to plain capitals and leaves every other character as it is.
        /// </summary>
        internal static string NormalizarNombre(string? s) => string.IsNullOrEmpty(s) ? "" :
            s.Replace("Á", "A").Replace("É", "E").Replace("Í", "I").Replace("Ó", "O");

        /// <summary>
        /// Extrae del texto el fragmento que coincide con el patrón de búsqueda.
        /// Si no hay coincidencia, devuelve el texto recortado.
        /// Devuelve "" si el texto está vacío.
        /// </summary>
        internal static string LimpiarYExtraerNombreCliente(string? t)
        {
            // Null, empty and whitespace-only text all give "".
            if (string.IsNullOrWhiteSpace(t)) return "";

            var match = System.Text.RegularExpressions.Regex.Match(
                t,
                @"(?i)\b(OC|01-|adhesivos)\b");

            if (match.Success)
            {
                // Only the matched token comes back, with the input's own casing, so "pedido oc
                // 55" returns "oc".
                return match.Value;
            }

            return t.Trim();
        }

        internal static string InferirEstatusGlobal(string factura)
        {
            // The checks are case-sensitive and run in order. Text with both PENDIENTE and PAGADO
            // gives "Pendiente", and text with none of the three also gives "Pendiente".
            if (factura.Contains("PENDIENTE")) return "Pendiente";
            if (factura.Contains("PAGADO")) return "Pagado";
            if (factura.Contains("PARCIAL")) return "Parcial";
            return "Pendiente";
        }

        // ================================================================
        // Helper para evaluar sello CFDI (RSA SHA256)
        // ================================================================
        private static bool VerificarSelloCfdi(string fch, RSA? rsaPub, XElement compEl, XNamespace cns, byte[] selloBytes)
        {
            try
            {
                if (rsaPub == null) return false;
                // The UTF-8 bytes of the original string built from the voucher element are
                // checked against the seal with SHA-256 and PKCS#1 v1.5 padding.
                var bytes = System.Text.Encoding.UTF8.GetBytes(CadenaOriginalUnica(compEl, cns, fch));
                return rsaPub.VerifyData(bytes, selloBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            }
            catch
            {
                // A missing key and any exception during the build or the check both count as an
                // invalid seal.
                return false;
            }
        }

        // ================================================================
        // Helpers para resolver archivos dentro de las raíces permitidas
        // ================================================================
        private static bool RutaDentroDeRaices(string? ruta, IEnumerable<string> raicesNorm)
        {
            if (string.IsNullOrWhiteSpace(ruta)) return false;
            string full;
            try
            {
                // The path is trimmed and made absolute before the prefix test, so relative
                // segments are resolved first.
                full = Path.GetFullPath(ruta.Trim());
            }
            catch
            {
                return false;
            }
            // The test is a case-insensitive prefix match. With root "D:\Cfdi\",
            // "D:\Cfdi\Lote\a.xml" passes, and it relies on the roots ending in a separator.
            return raicesNorm.Any(rz => full.StartsWith(rz, StringComparison.OrdinalIgnoreCase));
        }

        private static string? ResolverRutaBd(string? refBd, string extension, IEnumerable<string> raicesNorm)
        {
            if (string.IsNullOrWhiteSpace(refBd)) return null;
            var ruta = refBd.Trim();
            if (ruta.StartsWith("É")) return null;
            // The path must end with the requested extension, lie inside a root and exist, or null
            // comes back.
            if (!ruta.EndsWith(extension, StringComparison.OrdinalIgnoreCase)) return null;
            if (!RutaDentroDeRaices(ruta, raicesNorm)) return null;
            if (!System.IO.File.Exists(ruta)) return null;
            return Path.GetFullPath(ruta);
        }

        private string? BuscarArchivoPorUuid(string? uuid, string extension, IEnumerable<string> raicesNorm)
        {
            // Only text that parses as a GUID is searched, which keeps other text out of the file
            // pattern.
            if (string.IsNullOrWhiteSpace(uuid) || !Guid.TryParse(uuid.Trim(), out _)) return null;

            foreach (var raiz in raicesNorm)
            {
                try
                {
                    if (!Directory.Exists(raiz)) continue;
                    // Only the top level of each root is searched, for names that contain the UUID
                    // and end in the extension. The first match wins.
                    var encontrado = Directory.EnumerateFiles(raiz, string.Concat("*", uuid.Trim(), "*", extension), SearchOption.TopDirectoryOnly)
                        .FirstOrDefault();
                    if (encontrado != null && RutaDentroDeRaices(encontrado, raicesNorm))
                        return encontrado;
                }
                catch (Exception ex)
                {
                    // A failure in one root is logged and the search goes on with the next root.
                    _logger.LogWarning(ex, "Error buscando archivo por UUID");
                }
            }
            return null;
        }

        private static string NombreUnicoEnZip(string? nombre, HashSet<string> nombresUsados)
        {
            var baseNombre = Path.GetFileName(nombre);
            // Only the file-name part is kept, and an empty name becomes "archivo".
            if (string.IsNullOrWhiteSpace(baseNombre)) baseNombre = "archivo";

            var candidato = baseNombre;
            var n = 2;
            // The set's comparer decides what counts as taken. If "a.pdf" is taken, the loop tries
            // "a_2.pdf", then "a_3.pdf", until Add succeeds.
            while (!nombresUsados.Add(candidato))
            {
                candidato = $"{Path.GetFileNameWithoutExtension(baseNombre)}_{n++}{Path.GetExtension(baseNombre)}";
            }
            return candidato;
        }
    }
}
