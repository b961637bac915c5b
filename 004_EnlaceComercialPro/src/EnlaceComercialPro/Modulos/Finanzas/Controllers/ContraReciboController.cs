/*
 * Serves the counter-receipt endpoints: evidence files kept on disk in a CR/{id} folder under the
 * configured documents root, a merged PDF of those files, invoice and payment lookups, REP PDF
 * retrieval and soft deletion of a receipt. Each action opens its own SqlConnection from the
 * per-request company connection string and runs inline SQL or stored procedures through Dapper.
 * Many actions branch on EsInterno: internal users pass with at most an active-record check, while
 * other users are narrowed to their own customer through claims, session values or
 * ResourceAuthorization, and SinCamposInternos strips internal columns from their rows. Uploaded
 * images are re-encoded after an early dimension check, and PDFs over 5 MB are shrunk by an
 * external Ghostscript process. Actions marked NonAction keep their route attributes but are not
 * exposed as endpoints.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using System.Text.Json;
using Dapper;
using System.Data;
using System.Diagnostics;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using MimeKit;
using MailKit.Net.Smtp;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    [Authorize]
    [ApiController]
    [Filters.RequiresModule("MOD_CONTRARECIBOS", "MOD_FINANCIERO")]
    public partial class ContraReciboController : Controller
    {
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Root folder for every file path built here: CR/{id} for evidence, "Facturas NC/{folio}"
        /// and RepDocs for REP PDFs. It is read once from AppConfiguration:RutaDocumentosXml; if
        /// that key is missing, the value is null and Path.Combine in the file actions throws
        /// ArgumentNullException.
        /// </summary>
        private readonly string _rutaDocumentosXml;
        private readonly Repositories.IDashboardRepository _dashboardRepository;
        private readonly ILogger<ContraReciboController> _logger;
        /// <summary>
        /// Expression-bodied, so it reads the company context again on each use; each action builds
        /// its connections from whatever connection string the context holds for the current
        /// request.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        /// <summary>
        /// Limits applied by ExcedeDimensiones before any image is decoded: no side above 10000
        /// pixels and no more than 40 million pixels in total. For example, 8000x6000 is rejected
        /// at 48 million pixels even though both sides are under the side limit.
        /// </summary>
        private const int MAX_LADO_IMAGEN = 10000;
        private const int MAX_PIXELES_IMAGEN = 40_000_000;

        /// <summary>
        /// Only stores its dependencies and reads the documents root once; no file or database
        /// access happens until an action runs.
        /// </summary>
        public ContraReciboController(IConfiguration configuration, Repositories.IDashboardRepository dashboardRepository, ILogger<ContraReciboController> logger, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _rutaDocumentosXml = configuration.GetValue<string>("AppConfiguration:RutaDocumentosXml");
            _dashboardRepository = dashboardRepository;
            _logger = logger;
        }

        /// <summary>
        /// The TipoUsuario claim decides first, compared case-insensitively: "Interno" gives true
        /// and "Externo" gives false, whatever roles the user has. Any other or missing value falls
        /// back to membership in any role listed in _rolesInternos. For example, a claim of
        /// "EXTERNO" returns false even for a user who is also in an internal role.
        /// </summary>
        private bool EsInterno()
        {
            var tipo = User?.FindFirst("TipoUsuario")?.Value;
            if (string.Equals(tipo, "Interno", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(tipo, "Externo", StringComparison.OrdinalIgnoreCase)) return false;
            return _rolesInternos.Any(r => User.IsInRole(r));
        }

        /// <summary>
        /// Internal users get the requested id back unchanged. Everyone else gets the customer id
        /// that ResourceAuthorization.ClienteIdDelUsuario resolves, cast to int, with null turned
        /// into 0. GetPlantas treats 0 as no access. BuscarRegistros passes -1 to mean no filter,
        /// which survives here only for internal users.
        /// </summary>
        private int ScopeClienteId(int solicitado)
        {
            if (EsInterno()) return solicitado;
            return (int)(ResourceAuthorization.ClienteIdDelUsuario(User, solicitado) ?? 0);
        }

        // Only a customer user (a ClienteId claim above 0) is held to his own receipts.
        private async Task<bool> PerteneceContraReciboAsync(int id)
        {
            // The pattern match fails when GetClienteId yields null, and the method then answers
            // true without querying. Otherwise a parameterized lookup must find a row with both
            // the id and the user's customer id.
            if (User.GetClienteId() is not long clienteId) return true;
            using var db = new SqlConnection(_connectionString);
            return (await db.QueryAsync<int>(
                "SELECT 1 FROM [erp].[ContraRecibos] WHERE [Id] = @Id AND [ClienteID] = @ClienteId",
                new { Id = id, ClienteId = clienteId })).Any();
        }

        /// <summary>
        /// Lists the evidence files of one receipt. A receipt whose folder does not exist yet
        /// answers success with an empty list instead of 404, so a receipt with no uploads looks
        /// the same as one whose files were all deleted.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/evidencias-cr/{id}")]
        public async Task<IActionResult> GetEvidenciasCR(int id)
        {
            var directorioCR = Path.Combine(_rutaDocumentosXml, "CR", id.ToString());
            if (!Directory.Exists(directorioCR))
                return Json(new { success = true, archivos = new List<object>() });

            // Only PDF and image files are listed. Thumbnails are left out by their "_thumb"
            // suffix before the extension, the same naming rule the upload uses to create them and
            // the delete action uses to remove them.
            var extensionesPermitidas = new[] { ".pdf", ".jpg", ".jpeg", ".png" };
            var extensionesImagen = new[] { ".jpg", ".jpeg", ".png" };
            var archivos = Directory.GetFiles(directorioCR)
                .Where(f =>
                    extensionesPermitidas.Contains(Path.GetExtension(f).ToLower()) &&
                    !Path.GetFileNameWithoutExtension(f).EndsWith("_thumb"))
                .Select(f => {
                    // Path relative to the documents root with forward slashes. With root
                    // "D:\Docs" and file "D:\Docs\CR\15\a.png", the substring is "\CR\15\a.png",
                    // which becomes "/CR/15/a.png" and then "CR/15/a.png" after TrimStart.
                    var basePath  = f.Substring(_rutaDocumentosXml.Length).Replace("\\", "/").TrimStart('/');
                    // The file name is escaped as one URL segment, so a space becomes %20 and the
                    // download route receives it as the {nombre} segment.
                    var rutaRel   = Uri.EscapeDataString(Path.GetFileName(f));
                    var extension = Path.GetExtension(f).ToLower();
                    // The thumbnail would sit next to the file with the same extension, e.g.
                    // "a_thumb.png" for "a.png".
                    var thumbPath = Path.Combine(Path.GetDirectoryName(f),
                                        Path.GetFileNameWithoutExtension(f) + "_thumb" + extension);
                    // The thumb value is set only for an image whose thumbnail file exists; it is
                    // basePath with "." replaced by "_thumb.", so "CR/15/a.png" becomes
                    // "CR/15/a_thumb.png". PDFs and images without a thumbnail get null.
                    return new
                    {
                        nombre  = Path.GetFileName(f),
                        tamanio = new FileInfo(f).Length,
                        basePath,
                        ruta    = $"/api/EnlaceComercialPro/descargar-evidencia-cr/{id}/{rutaRel}",
                        thumb   = (extensionesImagen.Contains(extension) && System.IO.File.Exists(thumbPath))
                                    ? basePath.Replace(".", "_thumb.")
                                    : null,
                    };
                })
                .ToList();

            return Json(new { success = true, archivos });
        }

        [HttpGet("/api/EnlaceComercialPro/descargar-evidencia-cr/{id}/{nombre}")]
        public async Task<IActionResult> DescargarEvidenciaCR(int id, string nombre, [FromQuery] bool inline = false)
        {
            // Path.GetFileName drops any directory part, so "../x.pdf" becomes "x.pdf" and the
            // lookup stays inside the CR/{id} folder of the requested receipt.
            nombre = Path.GetFileName(nombre);
            var rutaCompleta = Path.Combine(_rutaDocumentosXml, "CR", id.ToString(), nombre);
            // Existence is checked before authorization, so a missing file answers 404 for every
            // caller.
            if (!System.IO.File.Exists(rutaCompleta)) return NotFound();

            // AuthZ: ruta puede venir URL-encoded ("CR%2F{id}%2F..."), se decodifica
            // explícitamente; se acota al subdirectorio de ESE contracheque.
            var rutaNorm = ResourceAuthorization.DecodificarRuta(Path.Combine("CR", id.ToString(), nombre));
            if (!await ResourceAuthorization.TieneAccesoAsync(_connectionString, User, rutaNorm))
                return Forbid();

            // The content type is chosen by lowercase extension; anything other than PDF, JPEG or
            // PNG is sent as application/octet-stream.
            var contentType = Path.GetExtension(nombre).ToLower() switch
            {
                ".pdf"  => "application/pdf",
                ".jpg" or ".jpeg" => "image/jpeg",
                ".png"  => "image/png",
                _       => "application/octet-stream"
            };
            // The disposition depends on the inline query flag alone: "inline" with ?inline=true
            // and "attachment" otherwise, for every content type.
            var disposition = contentType is "application/pdf" or "image/jpeg" or "image/png"
                                ? (inline ? "inline" : "attachment")
                                : (inline ? "inline" : "attachment");
            // The header is appended before the File result is returned; the result carries no
            // download name of its own, so this header supplies the file name.
            Response.Headers.Append("Content-Disposition", $"{disposition}; filename=\"{nombre}\"");
            // The whole file is read into memory before it is sent.
            var bytes = System.IO.File.ReadAllBytes(rutaCompleta);
            return File(bytes, contentType);
        }

        /// <summary>
        /// Uploads are rate-limited by UploadPolicy, capped at 30,000,000 bytes per request,
        /// require an antiforgery token and the ContraRecibos permission before the action body
        /// runs.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/subir-evidencia-cr/{id}")]
        [EnableRateLimiting("UploadPolicy")]
        [RequestSizeLimit(30_000_000)]
        [ValidateAntiForgeryToken]
        [Filters.RequiresPermission("ContraRecibos")]
        public async Task<IActionResult> SubirEvidenciaCR(int id, IFormFile archivo)
        {
            // A null or zero-length upload gets an HTTP 200 with success false, like every other
            // rejection in this action, so callers have to read the success field rather than the
            // status code.
            if (archivo == null || archivo.Length == 0)
                return Json(new { success = false, mensaje = "No se recibió ningún archivo" });

            // Internal users only need the receipt to exist with Activo = 1; a receipt
            // soft-deleted by Eliminar is refused here.
            if (EsInterno())
            {
                bool pertenece;
                using var db = new SqlConnection(_connectionString);
                pertenece = (await db.QueryAsync<long>(
                    "SELECT 1 FROM [erp].[ContraRecibos] WHERE [Id] = @Id AND Activo = 1",
                    new { Id = id })).Any();
                if (!pertenece)
                    return Json(new { success = false, mensaje = "No autorizado para este contrarecibo" });
            }
            else
            {
                // Other users must own the receipt: its ClienteID is compared with the session's
                // comma-separated "ClientesIds" list or, when that is absent, with the single
                // "ClienteId" session value, defaulting to 0. With "3,7" in session and ClienteID
                // 7 the upload proceeds; an unknown id returns no rows and is refused. A
                // non-numeric list entry makes int.Parse throw.
                using var db = new SqlConnection(_connectionString);
                var clienteIds = (await db.QueryAsync<int>(
                    "SELECT [ClienteID] FROM [erp].[ContraRecibos] WHERE [Id] = @Id", new { Id = id })).ToList();
                var idsUsuario = HttpContext.Session.GetString("ClientesIds")?.Split(',').Select(int.Parse).ToList()
                    ?? new List<int> { HttpContext.Session.GetInt32("ClienteId") ?? 0 };
                bool esDueno = clienteIds.Any(cid => idsUsuario.Contains(cid));
                if (!esDueno)
                    return Json(new { success = false, mensaje = "No autorizado para este contrarecibo" });
            }

            var extensionesPermitidas = new[] { ".pdf", ".jpg", ".jpeg", ".png" };
            var extensionesImagen     = new[] { ".jpg", ".jpeg", ".png" };
            // The type is judged only by the extension of the client-supplied file name,
            // lowercased, so ".PNG" is accepted as ".png".
            var ext = Path.GetExtension(archivo.FileName).ToLower();
            if (!extensionesPermitidas.Contains(ext))
                return Json(new { success = false, mensaje = "Solo se permiten archivos PDF, JPG, JPEG o PNG" });

            // The receipt folder is created on the first upload; the listing and print actions
            // rely on its absence to mean no evidence.
            var directorioCR = Path.Combine(_rutaDocumentosXml, "CR", id.ToString());
            if (!Directory.Exists(directorioCR)) Directory.CreateDirectory(directorioCR);

            // 5 * 1024 * 1024 = 5,242,880 bytes; a PDF up to that size is stored as uploaded.
            const long MAX_PDF_BYTES = 5 * 1024 * 1024;

            if (ext == ".pdf")
            {
                using var ms = new MemoryStream();
                await archivo.CopyToAsync(ms);
                byte[] datos = ms.ToArray();

                // A larger PDF is passed to Ghostscript. A null result (no executable found,
                // timeout, non-zero exit or no output) rejects the upload; a 7,340,032-byte file
                // reports "7.0 MB (máximo 5 MB)". A non-null result replaces the original bytes.
                if (datos.Length > MAX_PDF_BYTES)
                {
                    var comprimido = ComprimirPdfConGhostscript(datos);
                    if (comprimido == null)
                        return Json(new { success = false, mensaje = $"El PDF pesa {datos.Length / 1048576.0:F1} MB (máximo {MAX_PDF_BYTES / 1048576} MB). Reduce el tamaño antes de subirlo." });
                    datos = comprimido;
                }

                // The stored name is the local time to the second, an underscore and the original
                // base name, always with a lowercase ".pdf". The same name uploaded twice within
                // one second maps to one path, and the later write replaces the earlier file.
                var nombreArchivo = $"{DateTime.Now:yyyyMMddHHmmss}_{Path.GetFileNameWithoutExtension(archivo.FileName)}.pdf";
                await System.IO.File.WriteAllBytesAsync(Path.Combine(directorioCR, nombreArchivo), datos);
                return Json(new { success = true, mensaje = "Archivo subido correctamente", nombreArchivo });
            }
            else
            {
                using var ms = new MemoryStream();
                await archivo.CopyToAsync(ms);
                var archivoBytes = ms.ToArray();

                // The stored image is capped at 1024 pixels on its longest side and the thumbnail
                // at 300, both encoded as JPEG at quality 82.
                const int MAX_FULL_LADO  = 1024;
                const int MAX_THUMB_LADO = 300;
                const long CALIDAD = 82L;

                var nombreBase     = Path.GetFileNameWithoutExtension(archivo.FileName);
                // The stored name keeps the uploaded extension; the thumbnail name below derives
                // from it, which is how the listing and delete actions find the pair.
                var nombreArchivo  = $"{DateTime.Now:yyyyMMddHHmmss}_{nombreBase}{ext}";
                var rutaCompleta   = Path.Combine(directorioCR, nombreArchivo);

                var comprimidoFull = ComprimirImagenAJpeg(archivoBytes, MAX_FULL_LADO, CALIDAD);
                // The re-encoded bytes are kept only when encoding succeeded and the result is
                // smaller than the upload; otherwise the original bytes are written. A 4000x3000
                // photo is scaled to 1024x768 before this comparison.
                if (comprimidoFull != null && comprimidoFull.Length < archivoBytes.Length)
                    await System.IO.File.WriteAllBytesAsync(rutaCompleta, comprimidoFull);
                else
                    await System.IO.File.WriteAllBytesAsync(rutaCompleta, archivoBytes);

                // The thumbnail is made from the original upload bytes, not from the stored file,
                // and named base + "_thumb" + extension. If encoding returns null (bad header,
                // oversized, undecodable), no thumbnail is written and the listing reports thumb
                // as null.
                var nombreThumb  = Path.GetFileNameWithoutExtension(nombreArchivo) + "_thumb" + ext;
                var rutaThumb    = Path.Combine(directorioCR, nombreThumb);
                var comprimidoThumb = ComprimirImagenAJpeg(archivoBytes, MAX_THUMB_LADO, CALIDAD);
                if (comprimidoThumb != null)
                    await System.IO.File.WriteAllBytesAsync(rutaThumb, comprimidoThumb);

                return Json(new { success = true, mensaje = "Archivo subido correctamente", nombreArchivo });
            }
        }

        /// <summary>
        /// Deletion uses the same antiforgery, rate-limit, permission and ownership rules as the
        /// upload, with the same JSON-with-success-false refusals.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/borrar-evidencia-cr/{id}/{nombre}")]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("UploadPolicy")]
        [Filters.RequiresPermission("ContraRecibos")]
        public async Task<IActionResult> BorrarEvidenciaCR(int id, string nombre)
        {
            if (EsInterno())
            {
                bool pertenece;
                using var db = new SqlConnection(_connectionString);
                pertenece = (await db.QueryAsync<long>(
                    "SELECT 1 FROM [erp].[ContraRecibos] WHERE [Id] = @Id AND Activo = 1",
                    new { Id = id })).Any();
                if (!pertenece)
                    return Json(new { success = false, mensaje = "No autorizado para este contrarecibo" });
            }
            else
            {
                using var db = new SqlConnection(_connectionString);
                var clienteIds = (await db.QueryAsync<int>(
                    "SELECT [ClienteID] FROM [erp].[ContraRecibos] WHERE [Id] = @Id", new { Id = id })).ToList();
                var idsUsuario = HttpContext.Session.GetString("ClientesIds")?.Split(',').Select(int.Parse).ToList()
                    ?? new List<int> { HttpContext.Session.GetInt32("ClienteId") ?? 0 };
                bool esDueno = clienteIds.Any(cid => idsUsuario.Contains(cid));
                if (!esDueno)
                    return Json(new { success = false, mensaje = "No autorizado para este contrarecibo" });
            }

            // Directory parts are stripped so only a file directly inside this receipt's folder
            // can be removed.
            nombre = Path.GetFileName(nombre);
            var rutaCompleta = Path.Combine(_rutaDocumentosXml, "CR", id.ToString(), nombre);
            if (!System.IO.File.Exists(rutaCompleta))
                return Json(new { success = false, mensaje = "Archivo no encontrado" });

            // The main file is removed first, then its thumbnail is found by the upload's naming
            // rule: deleting "{stamp}_foto.jpg" also removes "{stamp}_foto_thumb.jpg" if it
            // exists.
            System.IO.File.Delete(rutaCompleta);

            var extension  = Path.GetExtension(nombre).ToLower();
            var nombreBase = Path.GetFileNameWithoutExtension(nombre);
            var directorio = Path.Combine(_rutaDocumentosXml, "CR", id.ToString());
            var thumbPath  = Path.Combine(directorio, nombreBase + "_thumb" + extension);
            if (System.IO.File.Exists(thumbPath))
                System.IO.File.Delete(thumbPath);

            return Json(new { success = true, mensaje = "Archivo eliminado" });
        }

        /// <summary>
        /// Builds one PDF from every evidence file of a receipt. Ownership is checked as in the
        /// upload, but a refusal here is an HTTP 403 rather than JSON.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/imprimir-remision/{id}")]
        public async Task<IActionResult> ImprimirRemisionPedido(int id)
        {
            if (EsInterno())
            {
                bool pertenece;
                using var db = new SqlConnection(_connectionString);
                pertenece = (await db.QueryAsync<long>(
                    "SELECT 1 FROM [erp].[ContraRecibos] WHERE [Id] = @Id AND Activo = 1",
                    new { Id = id })).Any();
                if (!pertenece)
                    return StatusCode(403, "No autorizado para este contrarecibo");
            }
            else
            {
                using var db = new SqlConnection(_connectionString);
                var clienteIds = (await db.QueryAsync<int>(
                    "SELECT [ClienteID] FROM [erp].[ContraRecibos] WHERE [Id] = @Id", new { Id = id })).ToList();
                var idsUsuario = HttpContext.Session.GetString("ClientesIds")?.Split(',').Select(int.Parse).ToList()
                    ?? new List<int> { HttpContext.Session.GetInt32("ClienteId") ?? 0 };
                bool esDueno = clienteIds.Any(cid => idsUsuario.Contains(cid));
                if (!esDueno)
                    return StatusCode(403, "No autorizado para este contrarecibo");
            }

            // A receipt with no evidence folder answers 404 instead of an empty PDF.
            var directorioCR = Path.Combine(_rutaDocumentosXml, "CR", id.ToString());
            if (!Directory.Exists(directorioCR))
                return NotFound("No se encontraron documentos para imprimir");

            // The writer streams into memoriaStream; the document must be opened before pages or
            // images are added and closed before the bytes are read.
            using var documentoCombinado = new iTextSharp.text.Document();
            using var memoriaStream = new MemoryStream();
            using var writer = iTextSharp.text.pdf.PdfWriter.GetInstance(documentoCombinado, memoriaStream);
            documentoCombinado.Open();

            // Thumbnails are skipped and the rest sorted by path; since upload names start with a
            // timestamp, this follows upload order. Files with other extensions are skipped inside
            // the loop.
            var archivos = Directory.GetFiles(directorioCR)
                .Where(f => !Path.GetFileNameWithoutExtension(f).EndsWith("_thumb"))
                .OrderBy(f => f)
                .ToList();

            foreach (var archivo in archivos)
            {
                var extension = Path.GetExtension(archivo).ToLower();

                if (extension == ".pdf")
                {
                    // Each source page sets the page size, including rotation, before NewPage, so
                    // the new page matches the source page; the imported page is drawn at the
                    // origin. FreeReader releases the reader's data from the writer once its pages
                    // are copied.
                    using var reader = new iTextSharp.text.pdf.PdfReader(archivo);
                    var cb = writer.DirectContent;

                    for (int pagina = 1; pagina <= reader.NumberOfPages; pagina++)
                    {
                        documentoCombinado.SetPageSize(reader.GetPageSizeWithRotation(pagina));
                        documentoCombinado.NewPage();
                        var paginaImportada = writer.GetImportedPage(reader, pagina);
                        cb.AddTemplate(paginaImportada, 0, 0);
                    }
                    writer.FreeReader(reader);
                }
                else if (extension is ".jpg" or ".jpeg" or ".png")
                {
                    // An image is fitted into the current page size less 40 points per dimension.
                    // That is the size of the last imported PDF page, or the default size of a new
                    // Document when no PDF came first. Only larger images are scaled down; any
                    // exception skips that image and the merge continues.
                    try
                    {
                        var imagen = iTextSharp.text.Image.GetInstance(archivo);
                        var maxWidth  = documentoCombinado.PageSize.Width  - 40;
                        var maxHeight = documentoCombinado.PageSize.Height - 40;

                        if (imagen.Width > maxWidth || imagen.Height > maxHeight)
                            imagen.ScaleToFit(maxWidth, maxHeight);

                        imagen.Alignment = iTextSharp.text.Image.ALIGN_CENTER;
                        documentoCombinado.NewPage();
                        documentoCombinado.Add(imagen);
                    }
                    catch { }
                }
            }

            // Close writes the PDF trailer into memoriaStream; reading the bytes before this would
            // give an incomplete file.
            documentoCombinado.Close();
            var bytes = memoriaStream.ToArray();
            return File(bytes, "application/pdf", $"CR_{id}_Evidencias.pdf");
        }

        /// <summary>
        /// Restricted to the listed roles. The path is relative to the documents root and may point
        /// to any file type under it, not only receipt evidence.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/descargar-archivo")]
        [Authorize(Roles = "Admin,Administrador,Gerente,Supervisor")]
        public async Task<IActionResult> DescargarArchivo([FromQuery] string ruta)
        {
            if (string.IsNullOrEmpty(ruta))
                return BadRequest("Ruta no proporcionada");

            var rutaBase       = _rutaDocumentosXml;
            // GetFullPath resolves "..", so the prefix test sees the real target: with root
            // "D:\Docs", "..\Otro\x.pdf" becomes "D:\Otro\x.pdf" and is refused with 400. An
            // absolute ruta makes Path.Combine return ruta itself, and the same test refuses it
            // when outside the root.
            var rutaCompletaSegura = Path.GetFullPath(Path.Combine(rutaBase, ruta));

            if (!rutaCompletaSegura.StartsWith(rutaBase))
                return BadRequest("Ruta inválida");

            if (!System.IO.File.Exists(rutaCompletaSegura))
                return NotFound("Archivo no encontrado");

            // AuthZ: la clave de bloqueo (ruta) se decodifica sola; la de
            // ?ruta= llega URL-encoded y se decodifica explícitamente.
            var rutaNormArchivo = ResourceAuthorization.DecodificarRuta(rutaCompletaSegura.Substring(rutaBase.Length));
            if (!await ResourceAuthorization.TieneAccesoAsync(_connectionString, User, rutaNormArchivo))
                return Forbid();

            // The type covers PDF and Office documents; images and everything else go as
            // application/octet-stream. The File call with a name makes the browser download
            // rather than display.
            var mimeType = Path.GetExtension(rutaCompletaSegura).ToLower() switch
            {
                ".pdf"  => "application/pdf",
                ".doc"  => "application/msword",
                ".docx" => "application/vnd.openxmlformats-officedocument.wordprocessingml.document",
                ".xls"  => "application/vnd.ms-excel",
                ".xlsx" => "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                _       => "application/octet-stream"
            };

            var bytes = await System.IO.File.ReadAllBytesAsync(rutaCompletaSegura);
            var fileName = Path.GetFileName(rutaCompletaSegura);

            return File(bytes, mimeType, fileName);
        }

        /// <summary>
        /// Returns JPEG bytes or null, never throws for an oversized image: the header dimensions
        /// are checked first so System.Drawing never decodes a picture beyond the limits. The scale
        /// never exceeds 1, so a small image is re-encoded at its own size.
        /// </summary>
        private static byte[] ComprimirImagenAJpeg(byte[] datos, int maxLado, long calidad)
        {
            if (!TryLeerDimensionesImagen(datos, out int anchoLeido, out int altoLeido) || ExcedeDimensiones(anchoLeido, altoLeido))
                return null;

            using var ms = new MemoryStream(datos);
            using var original = System.Drawing.Image.FromStream(ms);
            int ancho = original.Width;
            int alto  = original.Height;
            if (ancho <= 0 || alto <= 0)
                return null;

            // The longest side is brought down to maxLado: 4000x3000 with 1024 gives 0.256 and
            // 1024x768; with 300 it gives 0.075 and 300x225. Math.Max(1, …) keeps a thin image
            // from rounding to zero, e.g. 10000x5 at 300 gives 300x1.
            double escala   = Math.Min(1.0, (double)maxLado / Math.Max(ancho, alto));
            int nuevoAncho  = Math.Max(1, (int)Math.Round(ancho * escala));
            int nuevoAlto   = Math.Max(1, (int)Math.Round(alto * escala));

            using var lienzo = new System.Drawing.Bitmap(nuevoAncho, nuevoAlto);
            using (var g = System.Drawing.Graphics.FromImage(lienzo))
            {
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                g.SmoothingMode     = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                g.PixelOffsetMode   = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;
                // The canvas is filled white before drawing because JPEG has no transparency;
                // transparent areas of a PNG come out white.
                g.Clear(System.Drawing.Color.White);
                g.DrawImage(original, 0, 0, nuevoAncho, nuevoAlto);
            }

            // Looked up on every call; null when the platform reports no JPEG encoder, and the
            // caller then keeps the original bytes.
            var codecJpeg = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
                .FirstOrDefault(c => c.FormatID == System.Drawing.Imaging.ImageFormat.Jpeg.Guid);
            if (codecJpeg == null)
                return null;

            using var parametros = new System.Drawing.Imaging.EncoderParameters(1);
            // Quality is passed as a long, 82 from the upload action, on the 0–100 JPEG scale.
            parametros.Param[0] = new System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, calidad);
            using var salida = new MemoryStream();
            lienzo.Save(salida, codecJpeg, parametros);
            return salida.ToArray();
        }

        /// <summary>
        /// The GHOSTSCRIPT_PATH environment variable wins when it names an existing file. Otherwise
        /// the two Program Files "gs" folders are searched recursively in order, preferring the
        /// 64-bit console executable to the 32-bit one within each folder. The search runs again on
        /// every large PDF upload; null means compression is unavailable.
        /// </summary>
        private static string EncontrarGhostscript()
        {
            var configurado = Environment.GetEnvironmentVariable("GHOSTSCRIPT_PATH");
            if (!string.IsNullOrEmpty(configurado) && System.IO.File.Exists(configurado))
                return configurado;

            foreach (var raiz in new[] { @"C:\Program Files\gs", @"C:\Program Files (x86)\gs" })
            {
                if (Directory.Exists(raiz))
                {
                    var ejecutable = Directory.EnumerateFiles(raiz, "gswin64c.exe", SearchOption.AllDirectories).FirstOrDefault()
                                  ?? Directory.EnumerateFiles(raiz, "gswin32c.exe", SearchOption.AllDirectories).FirstOrDefault();
                    if (ejecutable != null)
                        return ejecutable;
                }
            }
            return null;
        }

        /// <summary>
        /// Input and output go through temp files named with fresh GUIDs, so concurrent uploads
        /// never share a path.
        /// </summary>
        private static byte[] ComprimirPdfConGhostscript(byte[] datos)
        {
            var ghostscript = EncontrarGhostscript();
            if (ghostscript == null)
                return null;

            var rutaEntrada = Path.Combine(Path.GetTempPath(), $"gs_{Guid.NewGuid():N}.pdf");
            var rutaSalida  = Path.Combine(Path.GetTempPath(), $"gs_{Guid.NewGuid():N}_out.pdf");
            try
            {
                System.IO.File.WriteAllBytes(rutaEntrada, datos);
                var inicio = new ProcessStartInfo { FileName = ghostscript };
                // pdfwrite with the /ebook preset and compatibility level 1.4 rewrites the file;
                // BATCH and NOPAUSE keep Ghostscript from waiting for input. Both paths are quoted
                // so spaces in the temp folder do not split the arguments.
                inicio.Arguments = "-sDEVICE=pdfwrite -dCompatibilityLevel=1.4 -dPDFSETTINGS=/ebook -dNOPAUSE -dQUIET -dBATCH "
                                 + $"-sOutputFile=\"{rutaSalida}\" \"{rutaEntrada}\"";
                // Redirecting standard output and error requires UseShellExecute false;
                // CreateNoWindow keeps a console from opening on the server.
                inicio.UseShellExecute = false;
                inicio.CreateNoWindow = true;
                inicio.RedirectStandardError = true;
                inicio.RedirectStandardOutput = true;

                using var proceso = Process.Start(inicio);
                if (proceso == null)
                    return null;

                // Both streams are drained asynchronously before waiting, so the process cannot
                // stall on a full pipe buffer while WaitForExit is blocking.
                var salidaEstandar = proceso.StandardOutput.ReadToEndAsync();
                var salidaError    = proceso.StandardError.ReadToEndAsync();
                // Ghostscript gets 60 seconds; on timeout the whole process tree is killed, given
                // up to 5 seconds to exit, and null is returned so the upload is refused.
                if (!proceso.WaitForExit(60_000))
                {
                    try { proceso.Kill(true); } catch { }
                    try { proceso.WaitForExit(5_000); } catch { }
                    return null;
                }
                // The readers get up to 5 seconds to finish; their text is never used, and
                // failures here are ignored.
                try { Task.WaitAll(new Task[] { salidaEstandar, salidaError }, 5_000); } catch { }

                // A non-zero exit code or a missing output file counts as failure, which the
                // caller reports as a too-large PDF.
                if (proceso.ExitCode != 0 || !System.IO.File.Exists(rutaSalida))
                    return null;
                return System.IO.File.ReadAllBytes(rutaSalida);
            }
            finally
            {
                // The finally block removes both temp files on every path, early returns and
                // exceptions included; a file that cannot be deleted is left behind without an
                // error.
                try { if (System.IO.File.Exists(rutaEntrada)) System.IO.File.Delete(rutaEntrada); } catch { }
                try { if (System.IO.File.Exists(rutaSalida)) System.IO.File.Delete(rutaSalida); } catch { }
            }
        }

        /// <summary>
        /// True for a non-positive side, any side over 10000, or a pixel count over 40 million
        /// computed as long. 6000x6000 (36 million) passes; 8000x6000 (48 million) fails.
        /// </summary>
        private static bool ExcedeDimensiones(int ancho, int alto)
        {
            if (ancho <= 0 || alto <= 0) return true;
            if (ancho > MAX_LADO_IMAGEN || alto > MAX_LADO_IMAGEN) return true;
            return (long)ancho * alto > MAX_PIXELES_IMAGEN;
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/buscar-registros")]
        public async Task<IActionResult> BuscarRegistros(
            [FromQuery] int? clienteId,
            [FromQuery] string inicio,
            [FromQuery] string fin,
            [FromQuery] string folio,
            [FromQuery] string estatus,
            [FromQuery] int offset = 0,
            [FromQuery] int limit = 50)
        {
            try
            {
                var parametros = new DynamicParameters();
                // A missing clienteId becomes -1. Internal users keep -1, which is sent as DBNull
                // so the procedure gets no customer filter; other users are replaced by their own
                // customer id, or 0 when none resolves.
                clienteId = ScopeClienteId(clienteId ?? -1);
                parametros.Add("@ClienteId", (clienteId == null || clienteId == -1) ? DBNull.Value : clienteId);
                // DateTime.Parse uses the server culture; a string it cannot read throws, and the
                // catch turns that into a 400 carrying the exception message.
                parametros.Add("@Inicio",    string.IsNullOrEmpty(inicio) ? DBNull.Value : DateTime.Parse(inicio));
                parametros.Add("@Fin",       string.IsNullOrEmpty(fin)    ? DBNull.Value : DateTime.Parse(fin));
                parametros.Add("@Folio",     string.IsNullOrEmpty(folio)  ? DBNull.Value : folio);
                parametros.Add("@Estatus",   string.IsNullOrEmpty(estatus) ? DBNull.Value : estatus);
                parametros.Add("@Offset",    offset);
                parametros.Add("@Limit",     limit);
                // Internal users send DBNull; others send the RUT that
                // ResourceAuthorization.RutDelUsuario derives from the user and the session's
                // "RutEmpresa", or DBNull when it returns null.
                parametros.Add("@RutFiltro", EsInterno() ? DBNull.Value : (ResourceAuthorization.RutDelUsuario(User, HttpContext.Session.GetString("RutEmpresa")) ?? (object)DBNull.Value));

                using var connection = new SqlConnection(_connectionString);
                var registros = await connection.QueryAsync("SP_EnlaceComercialPro_BuscarRegistrosContraRecibo", parametros, commandType: CommandType.StoredProcedure);
                // Dapper's dynamic rows implement IDictionary<string, object>, which lets
                // SinCamposInternos delete columns before serialization.
                return Json(SinCamposInternos(registros.Cast<IDictionary<string, object>>().ToList()));
            }
            catch (Exception ex)
            {
                return BadRequest(new { error = ex.Message });
            }
        }

        [HttpGet("/api/EnlaceComercialPro/obtener-info-factura/{folio}/{clienteId}")]
        public async Task<IActionResult> ObtenerInfoFactura(string folio, int clienteId, [FromQuery] int? crId = null)
        {
            // Computed before the try, so an exception here is not turned into the 400 the catch
            // below produces.
            var rutFiltro = EsInterno() ? null : ResourceAuthorization.RutDelUsuario(User, HttpContext.Session.GetString("RutEmpresa"));

            try
            {
                using var db = new SqlConnection(_connectionString);

                var p = new DynamicParameters();
                p.Add("@Folio", folio);
                p.Add("@IdCliente", clienteId);
                p.Add("@RutFiltro", rutFiltro);
                p.Add("@Total", dbType: DbType.Decimal, direction: ParameterDirection.Output);
                p.Add("@IvaCalculado", dbType: DbType.Decimal, direction: ParameterDirection.Output);

                var factura = await db.QueryFirstOrDefaultAsync<dynamic>(
                    "erp.SP_EnlaceComercialPro_ObtenerInfoFactura",
                    p,
                    commandType: CommandType.StoredProcedure
                );

                // No row from the procedure means the folio is unknown for this customer, or
                // filtered out by the RUT, and answers 404.
                if (factura == null)
                    return NotFound(new { success = false, mensaje = "No se encontró información de la factura" });

                // Payments are summed as absolute values rounded to two decimals, so rows of -500
                // and 300 give TotalPagado 800; with no rows ISNULL yields 0 and COUNT yields 0.
                var pagos = await db.QueryAsync<dynamic>(
                    @"SELECT ISNULL(SUM(ABS(CAST([Cantidad] AS decimal(10,2)))), 0) AS TotalPagado,
                             COUNT(*) AS NumPagos
                      FROM [erp].[FacturasContraRecibos]
                      WHERE [Folio] = @Folio AND [IdClient] = @IdCliente",
                    new { Folio = folio, IdCliente = clienteId }
                );

                var pagoData = pagos.FirstOrDefault();

                int numPagos          = (int)(pagoData?.NumPagos ?? 0);
                decimal totalPagado   = (decimal)(pagoData?.TotalPagado ?? 0m);
                decimal totalFactura  = (decimal)(factura.Total ?? 0m);
                decimal totalAPagar   = (decimal)(factura.TotalAPagar ?? 0m);
                decimal montoDevuelto = (decimal)(factura.MontoDevuelto ?? 0m);
                // The outstanding amount is the amount to pay less what was paid, e.g. 1,160 - 800
                // = 360, returned as restadoAlerta; overpayment gives a negative value.
                decimal adeudo        = totalAPagar - totalPagado;

                // Pre-bririnex facturado: la factura SIGUE pendiente mientras
                // el monto devuelto no se haya pagado por completo. Se libera solo
                // cuando el pago del anticipo (UUID_TEF) ya supera el monto devuelto.
                bool ocultarPendientesPrebririnex = false;
                if (crId.HasValue && montoDevuelto > 0m)
                {
                    var crPreint = await db.QueryFirstOrDefaultAsync<dynamic>(
                        "SELECT [UUID_TEF], [Bririnex] FROM [erp].[ContraRecibos] WHERE [Id] = @Id",
                        new { Id = crId.Value });
                    // Only a receipt row whose Bririnex is explicitly false counts; a missing row
                    // or a NULL Bririnex is treated as true, so the hiding rule is skipped.
                    bool esPre = crPreint != null && ((bool?)crPreint.Bririnex ?? true) == false;
                    if (esPre)
                    {
                        var folioAnticipo = (string)crPreint.UUID_TEF;
                        // Payments recorded under the receipt's UUID_TEF folio for the same
                        // customer are summed like the invoice payments. With montoDevuelto 1,000
                        // and 600 paid the flag is true; at exactly 1,000 it is false because the
                        // test is strictly less-than.
                        decimal pagadoAnticipo = folioAnticipo == null
                            ? 0m
                            : await db.QueryFirstOrDefaultAsync<decimal>(
                                @"SELECT ISNULL(SUM(ABS(CAST([Cantidad] AS decimal(10,2)))), 0)
                                  FROM [erp].[FacturasContraRecibos]
                                  WHERE [Folio] = @F AND [IdClient] = @IdCliente",
                                new { F = folioAnticipo, IdCliente = clienteId });
                        ocultarPendientesPrebririnex = pagadoAnticipo < montoDevuelto;
                    }
                }

                // The response carries the invoice fields, the computed totals and the hiding
                // flag; pagos is sent as an empty list, and payment rows are served by
                // GetPagosFactura.
                return Ok(new
                {
                    success    = true,
                    folio      = factura.Documento, clienteId = factura.IdCliente,
                    clienteNombre      = factura.ClienteNombre,
                    razonSocial        = factura.RazonSocial,
                    totalAPagar  = totalAPagar, effectiveDate = factura.EffectiveDate,
                    dias         = factura.Dias,
                    incluyeIva   = factura.IncluyeIva,
                    tasaIva      = factura.TasaIva,
                    total        = totalFactura,
                    rutEmpresa   = factura.RutEmpresa,
                    montoDevuelto,
                    ocultarPendientesPrebririnex,
                    totales          = new { totalFactura,          numPagosRealizados = numPagos,
                                             montoPagosRealizados   = totalPagado,
                                             restadoAlerta          = adeudo          },
                    pagos            = new List<dynamic>()
                });
            }
            catch (Exception ex)
            {
                return BadRequest(new { success = false, mensaje = "Error al obtener información: " + ex.Message });
            }
        }

        [HttpGet("/api/EnlaceComercialPro/registro/{id}")]
        public async Task<IActionResult> GetRegistro(int id)
        {
            // ISNULL defaults give the client fixed values for missing data, e.g. status
            // "PORVALIDAR", priority "Media" and VAT rate 0.16. Style 120 truncated to VARCHAR(10)
            // yields yyyy-MM-dd dates, and Fecha is returned only once Realizado = 1.
            const string sql = @"
                SELECT
                    Id, CR, ClienteID, ClienteNombre, DireccionEntrega,
                    ISNULL(FacturaDe, '')                    AS Remision,
                    AdmpClient,
                    ISNULL(Proyecto, '')                     AS Proyecto,
                    ISNULL(Procedimiento, '')                AS Procedimiento,
                    ISNULL(FechaEntrega, GETDATE())          AS FechaEntrega,
                    ISNULL(CONVERT(VARCHAR(10), EffectiveDate, 120), '') AS EffectiveDate,
                    ISNULL(Estatus, 'PORVALIDAR')            AS Estatus,
                    ISNULL(Prioridad, 'Media')               AS Prioridad,
                    ISNULL(Comentarios, '')                  AS Comentarios,
                    TotalSinIva, IvaCalculado, Total, AnticipoRecibido,
                    ISNULL(IncluyeIva, 1)                    AS IncluyeIva,
                    ISNULL(TasaIva, 0.16)                    AS TasaIva,
                    ISNULL(FechaMaxAprobacion, '')          AS FechaMaxAprobacion,
                    DiasPago,
                    ISNULL(MontoCoincide, 0)                AS MontoCoincide,
                    ISNULL(UUID_TEF, '')                     AS UUID_TEF,
                    ISNULL(Referencia2, '')                  AS Referencia2,
                    ISNULL(CONVERT(VARCHAR(10), FechaPromesaPago, 120), '') AS FechaPromesaPago,
                    ISNULL(CONVERT(VARCHAR(10), FechaProgramacion, 120), '') AS FechaProgramacion,
                    CASE WHEN Realizado = 1 THEN CONVERT(VARCHAR(10), Fecha, 120) ELSE NULL END AS Fecha,
                    CONVERT(VARCHAR(10), FechaRecibo, 120)   AS FechaRecibo,
                    ISNULL(Realizado, 0)                     AS Realizado,
                    ISNULL(TieneDevolucion, 0)               AS TieneDevolucion,
                    ISNULL(MontoDevolucion, 0)               AS MontoDevolucion,
                    ISNULL(IncluyeDevolucion, 1)             AS IncluyeDevolucion,
                    ISNULL(Notificado, 0)                    AS Notificado,
                    ISNULL(MultiFactura, 0)                  AS MultiFactura,
                    TotalAPagarOriginal,
                    ISNULL(UsuarioRegistro, '')              AS UsuarioRegistro,
                    ISNULL(Referencia, '')                   AS Referencia,
                    FechaPago,
                    ISNULL(InsumosEntregados, 0)            AS InsumosEntregados,
                    ISNULL(TieneNotaCredito, 0)             AS TieneNotaCredito,
                    ISNULL(FolioNotaCredito, '')             AS FolioNotaCredito,
                    FolioNotaCredito24,
                    ISNULL(TieneNotaCargo, 0)               AS TieneNotaCargo,
                    ISNULL(FolioNotaCargo, '')               AS FolioNotaCargo,
                    DocumentosSoporte,
                    ISNULL(CONVERT(VARCHAR(10), FechaProgramada, 120), '') AS FechaProgramada,
                    MontoValorActual,
                    ISNULL(PagoServicio, 0)                  AS PagoServicio,
                    ISNULL(Bririnex, 1)                    AS Bririnex,
                    ISNULL(BancoOrigenId, 0)                 AS BancoOrigenId,
                    ISNULL(BancoOrigenTexto, '')             AS BancoOrigenTexto,
                    ISNULL(CostoAplica, 0)                   AS CostoAplica,
                    ISNULL(MontoCosto, 0)                    AS MontoCosto,
                    ISNULL(IncluyeIvaCosto, 0)               AS IncluyeIvaCosto,
                    ISNULL(FormaPago, 0)                     AS FormaPago,
                    ISNULL(Conciliado, 0)                    AS Conciliado,
                    ISNULL(FacturarPagoServicio, 0)          AS FacturarPagoServicio,
                    ISNULL(DepartamentoId, 0)                AS DepartamentoId
                FROM [erp].[ContraRecibos]
                WHERE Id = @Id";

            using var db = new SqlConnection(_connectionString);
            var registro = await db.QueryFirstOrDefaultAsync(sql, new { Id = id });
            if (registro == null) return NotFound();

            // The dynamic row is edited as a dictionary so the cleanup below changes what is
            // serialized.
            if (registro is IDictionary<string, object> dict)
            {
                // A customer user sees only a receipt of his own customer.
                if (!EsInterno() && ResourceAuthorization.EsExterno(User)
                    && Convert.ToString(dict["ClienteID"]) != Convert.ToString(User.GetClienteId())) return NotFound();
                // For every user, Referencia survives only when, after trimming, it is "CI-"
                // followed by one to six digits: "CI-1234" is kept, while "CI-1234567" or any
                // other text becomes "".
                var ciPartida = new System.Text.RegularExpressions.Regex(@"^CI-\d{1,6}$");
                if (dict.TryGetValue("Referencia", out var refValObj))
                {
                    var refVal = refValObj as string;
                    if (refVal != null && !ciPartida.IsMatch(refVal.Trim())) dict["Referencia"] = "";
                }
                if (dict.TryGetValue("Comentarios", out var comValObj))
                {
                    var comVal = comValObj as string;
                    if (comVal != null)
                    {
                        // Line endings are normalized and only lines starting with "Consola
                        // Interna: " are kept: "Nota\r\nConsola Interna: ok" becomes "Consola
                        // Interna: ok", and a text with no such line becomes "".
                        var lineas = comVal.Replace("\r\n", "\n").Split('\n');
                        var conservadas = lineas.Where(l => l.StartsWith("Consola Interna: ")).ToList();
                        dict["Comentarios"] = conservadas.Count > 0 ? string.Join("\n", conservadas) : "";
                    }
                }
            }
            return Json(registro);
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/clientes")]
        [Filters.RequiresPermission("ContraRecibos", "Clientes")]
        public async Task<IActionResult> GetClientes([FromQuery] bool mostrarTodos = false)
        {
            try
            {
                using var connection = new SqlConnection(_connectionString);
                var parametros = new DynamicParameters();
                parametros.Add("@MostrarTodos", mostrarTodos);
                // Internal users pass null so the procedure gets no RUT restriction; others pass
                // their derived RUT or DBNull.
                parametros.Add("@RutUsuario", EsInterno() ? null : (ResourceAuthorization.RutDelUsuario(User, HttpContext.Session.GetString("RutEmpresa")) ?? (object)DBNull.Value));
                var clientes = await connection.QueryAsync("SP_EnlaceComercialPro_ObtenerClientesContraReciboDDL", parametros, commandType: CommandType.StoredProcedure);
                return Json(new { success = true, clientes });
            }
            catch (Exception ex) { return BadRequest(new { error = ex.Message }); }
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/facturas-pendientes")]
        public async Task<IActionResult> GetFacturasPendientes(int clienteId, [FromQuery] string inicio, [FromQuery] string fin)
        {
            var rutFiltro = EsInterno() ? null : ResourceAuthorization.RutDelUsuario(User, HttpContext.Session.GetString("RutEmpresa"));
            try
            {
                using var db = new SqlConnection(_connectionString);
                var parametros = new DynamicParameters();
                parametros.Add("@ClienteID", clienteId);
                parametros.Add("@Inicio",    string.IsNullOrEmpty(inicio) ? DBNull.Value : DateTime.Parse(inicio));
                parametros.Add("@Fin",       string.IsNullOrEmpty(fin)    ? DBNull.Value : DateTime.Parse(fin));
                parametros.Add("@RutFiltro", rutFiltro);
                var facturas = await db.QueryAsync("erp.SP_EnlaceComercialPro_ObtenerFacturasPendientesPago", parametros, commandType: CommandType.StoredProcedure);
                return Ok(new { success = true, data = facturas });
            }
            catch (Exception ex)
            {
                // Failures still answer HTTP 200, with success false and an empty data array, so
                // the caller sees an empty list.
                return Ok(new { success = false, error = ex.Message, data = Array.Empty<object>() });
            }
        }

        [HttpGet("/api/EnlaceComercialPro/plantas/{clienteId}")]
        public async Task<IActionResult> GetPlantas(int clienteId)
        {
            // Non-internal users are moved to their own customer whatever id they ask for, and are
            // refused when none resolves; deleted plants (Borrado = 1) are never returned.
            if (!EsInterno()) { clienteId = ScopeClienteId(clienteId); if (clienteId == 0) return Forbid(); }
            try
            {
                using var db = new SqlConnection(_connectionString);
                var plantas = await db.QueryAsync(
                    "SELECT Id, Planta, RX, TX, BancoV FROM erp.Planta WHERE IdC = @ClienteId AND Borrado = 0",
                    new { ClienteId = clienteId }
                );
                return Ok(new { success = true, data = plantas });
            }
            catch (Exception ex)
            {
                return BadRequest(new { success = false, error = ex.Message });
            }
        }

        [HttpGet("/api/EnlaceComercialPro/pagos-factura/{folio}")]
        public async Task<IActionResult> GetPagosFactura(string folio)
        {
            try
            {
                // A customer user (a ClienteId claim above 0) sees only his own payments.
                var clienteId = User.GetClienteId();
                using var db = new SqlConnection(_connectionString);
                var pagos = await db.QueryAsync(
                    @"SELECT fcr.*, ABS(CAST(fcr.Cantidad AS float)) AS CantidadPositiva
                      FROM [erp].[FacturasContraRecibos] fcr
                      WHERE fcr.Folio = @Folio AND (@ClienteId IS NULL OR fcr.IdClient = @ClienteId)",
                    new { Folio = folio, ClienteId = clienteId }
                );
                // Rows are stripped of internal columns only when a customer id was found;
                // otherwise they are returned exactly as queried.
                return Ok(new { success = true, data = clienteId == null ? pagos : SinCamposInternos(pagos.Cast<IDictionary<string, object>>().ToList()) });
            }
            catch (Exception ex)
            {
                return BadRequest(new { success = false, error = ex.Message });
            }
        }

        [HttpGet("/api/EnlaceComercialPro/rep-pdf/{folio}")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> GetRepPdf(string folio)
        {
            // The folio must be a bare file name, since it becomes a folder and a file name below;
            // "a/b", "." and ".." are refused.
            if (string.IsNullOrWhiteSpace(folio) || folio != Path.GetFileName(folio) || folio == "." || folio == "..")
                return BadRequest(new { success = false, mensaje = "Folio inválido" });
            // Only a customer user (a ClienteId claim above 0) is held to his own invoices.
            if (User.GetClienteId() is long clienteDueno)
            {
                using var dbAuth = new SqlConnection(_connectionString);
                var esDueno = (await dbAuth.QueryAsync<int>(
                    "SELECT 1 FROM [erp].[FacturasContraRecibos] WHERE [Folio] = @Folio AND [IdClient] = @ClienteId",
                    new { Folio = folio, ClienteId = clienteDueno })).Any();
                if (!esDueno) return Forbid();
            }
            // First source: PDFs in "Facturas NC/{folio}". Files ending in "_crp.pdf" sort first,
            // the rest by last write time, oldest first, and the first one is served; with
            // "a_crp.pdf" and "b.pdf" present, "a_crp.pdf" wins.
            var directorioNc = Path.Combine(_rutaDocumentosXml, "Facturas NC", folio);
            var candidatosNc = Directory.Exists(directorioNc)
                ? Directory.EnumerateFiles(directorioNc, "*.pdf", SearchOption.TopDirectoryOnly)
                    .OrderBy(f => f, Comparer<string>.Create((a, b) =>
                    {
                        if (a.EndsWith("_crp.pdf", StringComparison.OrdinalIgnoreCase))
                            return b.EndsWith("_crp.pdf", StringComparison.OrdinalIgnoreCase) ? 0 : -1;
                        if (b.EndsWith("_crp.pdf", StringComparison.OrdinalIgnoreCase)) return 1;
                        return System.IO.File.GetLastWriteTimeUtc(a).CompareTo(System.IO.File.GetLastWriteTimeUtc(b));
                    }))
                    .ToArray()
                : Array.Empty<string>();
            if (candidatosNc.Length > 0)
            {
                // FileShare.ReadWrite lets the file open while another process writes it; the
                // stream is handed to the FileStreamResult, which disposes it after the response.
                var fsNc = System.IO.File.Open(candidatosNc[0], FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                return File(fsNc, "application/pdf", $"REP_{folio}.pdf");
            }

            // Second source: the customer is looked up by folio in ERP_Cobranza and, failing that,
            // in FacturasAcumuladoComplemento, using CteId or the ClienteID of the receipt whose
            // Id is DestDir2 as a number; TRY_CAST gives NULL for non-numeric text.
            using (var db = new SqlConnection(_connectionString))
            {
                var clienteId = await db.QueryFirstOrDefaultAsync<int?>(
                    @"SELECT TOP (1) [IdClient]
                      FROM [EnlaceFiscal].[cobra].[ERP_Cobranza]
                      WHERE [DocNumERPEnlace] = @Folio",
                    new { Folio = folio });

                if (clienteId == null)
                {
                    clienteId = await db.QueryFirstOrDefaultAsync<int?>(
                        @"SELECT TOP (1) COALESCE(fa.[CteId],
                                    (SELECT [ClienteID]
                                     FROM [erp].[ContraRecibos]
                                     WHERE [ID] = TRY_CAST(fa.[DestDir2] AS INT)))
                          FROM [erp].[FacturasAcumuladoComplemento] fa
                          WHERE fa.[NumeroFactura] = @Folio",
                        new { Folio = folio });
                }

                // Only a positive customer id with a VConfiguracionCR row leads to the web fetch;
                // otherwise control falls through to the RepDocs file.
                if (clienteId.HasValue && clienteId.Value > 0)
                {
                    var contraReciboCliente = await db.QueryFirstOrDefaultAsync<VCR_Cliente?>(
                        @"SELECT [CRPDF], [Cliente]
                          FROM [EnlaceFiscal].[cat].[VConfiguracionCR]
                          WHERE [IDCliente] = @ClienteId",
                        new { ClienteId = clienteId.Value });

                    if (contraReciboCliente != null)
                    {
                        // A new HttpClient per request with a 15-second timeout and a fixed
                        // User-Agent; EnsureSuccessStatusCode throws on a non-success status, and
                        // that exception is not caught in this action.
                        using var http = new System.Net.Http.HttpClient();
                        http.Timeout = TimeSpan.FromSeconds(15);
                        http.DefaultRequestHeaders.Add("User-Agent",
                            "Mozilla/5.0 (compatible; EnlaceComercialPro/1.0; +https://portal.example)");

                        var response = await http.GetAsync(contraReciboCliente.point);
                        response.EnsureSuccessStatusCode();

                        var html = await response.Content.ReadAsStringAsync();
                        // The PDF address is whatever CrpDestinoLink returns for the fetched HTML;
                        // an empty value answers 404 naming the customer.
                        var urlPdf = contraReciboCliente.CrpDestinoLink(html);

                        if (string.IsNullOrWhiteSpace(urlPdf))
                        {
                            return NotFound(new
                            {
                                success = false,
                                mensaje = $"No se encontró CRPDF en la página del cliente: {contraReciboCliente.Cliente}"
                            });
                        }

                        // Only an absolute http or https address is followed, so relative links
                        // and other schemes are refused with 400.
                        if (!Uri.TryCreate(urlPdf, UriKind.Absolute, out var uriPdf) ||
                            (uriPdf.Scheme != Uri.UriSchemeHttp && uriPdf.Scheme != Uri.UriSchemeHttps))
                        {
                            return BadRequest(new { success = false, mensaje = "URL de PDF inválida" });
                        }

                        // ResponseHeadersRead returns once headers arrive, so the final address
                        // and content type are checked before the body is read.
                        var pdfResponse = await http.GetAsync(urlPdf, HttpCompletionOption.ResponseHeadersRead);
                        pdfResponse.EnsureSuccessStatusCode();

                        // RequestMessage.RequestUri reflects the last request after redirects, so
                        // the scheme check also covers where a redirect ended up.
                        var finalUrl = pdfResponse.RequestMessage!.RequestUri!;
                        var contentType = pdfResponse.Content.Headers.ContentType?.MediaType ?? "";
                        if (finalUrl.Scheme != Uri.UriSchemeHttp && finalUrl.Scheme != Uri.UriSchemeHttps)
                            return BadRequest(new { success = false, mensaje = "Redirección no permitida (scheme inválido)" });
                        // The media type must contain "pdf", e.g. "application/pdf"; an HTML page
                        // such as a login screen ("text/html") answers 400.
                        if (!contentType.Contains("pdf", StringComparison.OrdinalIgnoreCase))
                            return BadRequest(new { success = false, mensaje = "La URL no apunta a un PDF válido" });

                        // The download name is the unescaped last segment of the final path; a
                        // path ending in "/" gives an empty name, replaced by
                        // "{Cliente}_{folio}.pdf".
                        var nombreArchivo = Path.GetFileName(Uri.UnescapeDataString(finalUrl.AbsolutePath));
                        if (string.IsNullOrWhiteSpace(nombreArchivo))
                            nombreArchivo = $"{contraReciboCliente.Cliente}_{folio}.pdf";

                        return File(await pdfResponse.Content.ReadAsByteArrayAsync(), "application/pdf", nombreArchivo);
                    }
                }
            }

            // Last source, reached when no NC folder file exists and no customer configuration was
            // found: RepDocs/{folio}.pdf under the documents root. TrimEnd prevents a doubled
            // separator when the root ends with one.
            var rutaRepPath = $"{_rutaDocumentosXml.TrimEnd(Path.DirectorySeparatorChar)}{Path.DirectorySeparatorChar}RepDocs{Path.DirectorySeparatorChar}{folio}.pdf";

            if (System.IO.File.Exists(rutaRepPath))
            {
                try
                {
                    // A shared read is tried first; an IOException is logged as a warning and the
                    // file is read whole instead, which can also throw.
                    var fs = System.IO.File.Open(rutaRepPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    return File(fs, "application/pdf", $"{folio}.pdf");
                }
                catch (IOException ioEx)
                {
                    _logger.LogWarning("ContraRecibo: FileShare falló (IOException) para '{Ruta}': {Msg}. Fallback a File.ReadAllBytes", rutaRepPath, ioEx.Message);
                    var bytes = System.IO.File.ReadAllBytes(rutaRepPath);
                    return File(bytes, "application/pdf", $"{folio}.pdf");
                }
            }
            else
            {
                // The 404 reports only the file name, not the server path.
                return NotFound(new
                {
                    success = false,
                    mensaje = $"No se encontró el archivo REP en el servidor.",
                    rutaIntentada = $"{folio}.pdf"
                });
            }
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/historial-pagos-recientes")]
        public async Task<IActionResult> GetHistorialPagosRecientes()
        {
            try
            {
                using var connection = new SqlConnection(_connectionString);
                // Runs the procedure with no parameters, so every caller gets the same rows,
                // unfiltered and unstripped.
                var resultado = await connection.QueryAsync("erp.SP_EnlaceComercialPro_ObtenerUltimosPagosPendientes", commandType: System.Data.CommandType.StoredProcedure);
                return Json(resultado);
            }
            catch (Exception ex) { return BadRequest(new { error = ex.Message }); }
        }

        /// <summary>
        /// Internal users get the list untouched. For others the six named columns are removed in
        /// place from every row; a missing key is ignored. The same list instance is returned.
        /// </summary>
        private List<IDictionary<string, object>> SinCamposInternos(List<IDictionary<string, object>> filas)
        {
            if (EsInterno()) return filas;
            string[] sensibles = { "Comentarios", "ComentariosCR", "SolicitadoPorInterno", "MontoDevuelto", "TasaCambioDevolucion", "UUID_Devolucion" };
            foreach (var fila in filas)
                foreach (var c in sensibles)
                    fila.Remove(c);
            return filas;
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/pagos-contrarecibo/{id}")]
        public async Task<IActionResult> GetPagosContraRecibo(int id)
        {
            // Customer users are refused with 403 unless the receipt is theirs; rows are matched
            // by Id_CR and then stripped for non-internal users.
            if (!await PerteneceContraReciboAsync(id)) return Forbid();
            const string sql = @"SELECT fcr.*, ABS(CAST(fcr.Cantidad AS float)) AS CantidadPositiva
                                 FROM [erp].[FacturasContraRecibos] fcr
                                 WHERE fcr.Id_CR = @Id";
            using var db = new SqlConnection(_connectionString);
            var pagos = await db.QueryAsync(sql, new { Id = id });
            return Ok(SinCamposInternos(pagos.Cast<IDictionary<string, object>>().ToList()));
        }

        /// <summary>
        /// Reads the generated invoice inside the caller's transaction. No row gives a default
        /// result with zero amounts, false and null audit fields. A NULL Total falls back to
        /// SubTotal + Impuestos: 1,000 and 160 give 1,160. TRY_CONVERT turns unconvertible text
        /// into NULL and then 0, incluyeIva is true only when tax is above 0, and Fecha becomes
        /// yyyy-MM-dd.
        /// </summary>
        private static async Task<FacturaResolucionCR> ResolverFacturaCRAsync(IDbConnection db, IDbTransaction t, string folio, long clienteId)
        {
            const string sql = @"
                SELECT TOP (1)
                       [EffectiveDate],
                       ISNULL(TRY_CONVERT(decimal(18,2),[SubTotal]),   0)    AS SubTotal,
                       ISNULL(TRY_CONVERT(decimal(18,2),[Impuestos]),  0)    AS Impuestos,
                       TRY_CONVERT(decimal(18,2),[Total])                    AS TotalRaw,
                       NULLIF(LTRIM(RTRIM(CONVERT(varchar(80),[Referencia]))), '') AS Referencia,
                       NULLIF(LTRIM(RTRIM(CONVERT(varchar(80),[Term]))),       '') AS Term,
                       [Fecha]
                FROM [EnlaceFiscal].[dbo].[ERP_FacturasGeneradas]
                WHERE [Factura] = @Folio AND [IdC] = @ClienteId";
            var cmd = new CommandDefinition(sql, new { Folio = folio, ClienteId = clienteId }, t);
            var row = await db.QueryFirstOrDefaultAsync(cmd);
            if (row == null)
                return new FacturaResolucionCR(default, 0m, 0m, 0m, false, null, null, null);
            decimal sub = (decimal)(row.SubTotal ?? 0m);
            decimal iva = (decimal)(row.Impuestos ?? 0m);
            decimal tot = row.TotalRaw as decimal? ?? (decimal)(row.SubTotal ?? 0m) + (decimal)(row.Impuestos ?? 0m);
            bool incluyeIva = iva > 0m;
            string? audRef  = (string?)row.Referencia;
            string? audTerm = (string?)row.Term;
            string? audFec = row.Fecha is null ? null : ((DateTime)row.Fecha).ToString("yyyy-MM-dd");
            return new FacturaResolucionCR((DateTime)row.EffectiveDate, sub, iva, tot, incluyeIva, audRef, audTerm, audFec);
        }

        /// <summary>
        /// Restricted to the listed roles. Internal users may delete only a receipt whose
        /// AdmpClient equals their UsuarioId claim, with a missing claim read as 0; a missing
        /// receipt is refused the same way.
        /// </summary>
        [HttpDelete("/api/EnlaceComercialPro/eliminar/{id}")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador,Gerente")]
        public async Task<IActionResult> Eliminar(int id)
        {
            if (EsInterno())
            {
                using var chk = new SqlConnection(_connectionString);
                var p = await chk.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT AdmpClient FROM [erp].[ContraRecibos] WHERE Id = @Id",
                    new { Id = id });
                if (p == null || (long)p.AdmpClient != long.Parse(User.FindFirst("UsuarioId")?.Value ?? "0"))
                    return StatusCode(403, new { success = false, mensaje = "No autorizado para eliminar este contrarecibo" });
            }

            {
                // Reads the Valor of the erp.General row with ID 4; only an exact 0 blocks
                // deletion, while NULL, a missing row or any other number lets it proceed.
                const string sqlVal = "SELECT Valor FROM erp.General WHERE ID = 4";

                using var dbCheck = new SqlConnection(_connectionString);
                var valor = await dbCheck.ExecuteScalarAsync<int?>(sqlVal);

                if (valor == 0)
                    return BadRequest(new { success = false, mensaje = "No se puede eliminar el registro. Consultar con área encargada." });
            }

            // Deletion is a soft delete that sets Activo = 0; the Activo = 1 checks in the upload,
            // delete and print actions then refuse internal users for this receipt.
            const string sql = "UPDATE [erp].[ContraRecibos] SET Activo = 0 WHERE Id = @Id";
            using var connection = new SqlConnection(_connectionString);
            await connection.OpenAsync();
            // The single update runs in a transaction; a failure rolls back and rethrows, so the
            // caller gets the exception rather than a JSON error.
            using var transaction = await connection.BeginTransactionAsync();
            try
            {
                await connection.ExecuteAsync(sql, new { Id = id }, transaction);
                await transaction.CommitAsync();
            }
            catch
            {
                await transaction.RollbackAsync();
                throw;
            }
            return Ok(new { success = true, message = "Registro eliminado correctamente" });
        }
    }
}
