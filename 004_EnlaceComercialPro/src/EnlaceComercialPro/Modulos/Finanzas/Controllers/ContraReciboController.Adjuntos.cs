/*
 * Attaches a receipt file to a voucher and serves the voucher's stored PDF, with one access rule
 * for both actions. Internal users always pass. Anyone else needs an IdInfoUsuario claim equal to
 * the voucher's ID_UsuarioAutoridad. The upload reads the whole file into memory, validates it,
 * may shrink it, then writes it to the per-company, per-voucher folder and renames it if the name
 * is taken. Both actions open a new Dapper connection per call on the shared _connectionString
 * field.
 */
using System.Security.Claims;
using Dapper;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

public partial class ContraReciboController : Controller
{
    /// <summary>
    /// Sube el comprobante de un contrarecibo y lo guarda en la carpeta de documentos de
    /// pago de la empresa. Las imágenes se optimizan a JPEG y los PDF se comprimen con
    /// Ghostscript sólo cuando el resultado es menor.
    /// </summary>
    [HttpPost("operacionescomerciales/contrarecibo/{id:int}/adjuntar")]
    public async Task<IActionResult> AdjuntarArchivo(int id, IFormFile? archivo)
    {
        // INTERNOS: acceden a todos los contrarecibos; los EXTERNOS pasan por el guard.
        if (!EsInterno())
        {
            // A voucher that does not exist yields a null authority, so external users get 403 for
            // it rather than 404.
            if (!await UsuarioPuedeAccederCR(id)) return Forbid();
        }

        if (archivo == null || archivo.Length == 0)
            return BadRequest(new { success = false, message = "No se recibió ningún archivo." });
        // The limit is 20,971,520 bytes; a file of exactly that size is accepted.
        if (archivo.Length > 20 * 1024 * 1024)
            return BadRequest(new { success = false, message = "El archivo excede el tamaño máximo permitido (20 MB)." });

        // Sanitizar el nombre y validar la extensión (PDF / imagen).
        string fileName = Path.GetFileName(archivo.FileName ?? "");
        if (string.IsNullOrWhiteSpace(fileName))
            return BadRequest(new { success = false, message = "Nombre de archivo inválido." });
        string ext = Path.GetExtension(fileName).ToLowerInvariant();
        // .gif is allowed here but is not in the image list used further down, so GIFs skip both
        // compression branches and are saved unchanged.
        string[] permitidas = { ".pdf", ".jpg", ".jpeg", ".png", ".gif", ".bmp", ".webp", ".tiff" };
        if (Array.IndexOf(permitidas, ext) < 0)
            return BadRequest(new { success = false, message = "Formato no permitido. Solo se aceptan PDF o imágenes." });

        try
        {
            // The folder depends on the current company and the voucher id, so the same file name
            // under two vouchers never collides.
            string carpeta = CuentasPorCobrarSourcingService.RutaDocumentoPagoBase(_companyContext.EmpresaActual, id);
            if (!Directory.Exists(carpeta))
                Directory.CreateDirectory(carpeta);

            byte[] bytes;
            using (var memStream = new MemoryStream())
            {
                await archivo.CopyToAsync(memStream);
                bytes = memStream.ToArray();
            }
            // The pre-compression size is kept so the log and the response can report both sizes.
            long bytesOriginales = bytes.Length;
            if (!EsPdf(ext, bytes))
            {
                return BadRequest(new { success = false, message = "El archivo no es un PDF válido." });
            }

            bool esImagen = (Array.IndexOf(new[] { ".jpg", ".jpeg", ".png", ".bmp", ".webp", ".tiff" }, ext) >= 0);
            // If the dimensions cannot be read, the guard is skipped and the file continues to
            // compression as it is.
            if (esImagen) {
                // Rechazar imágenes de dimensiones absurdas (decompression bomb) antes del decode.
                if (TryLeerDimensionesImagen(bytes, out int imgAnchoPx, out int imgAltoPx)
                    && ExcedeDimensiones(imgAnchoPx, imgAltoPx))
                {
                    return BadRequest(new { success = false,
                        message = $"La imagen es demasiado grande ({imgAnchoPx}×{imgAltoPx} px). Máximo {MaxDimImagenPx}×{MaxDimImagenPx} px." });
                }
                // Optimizar el tamaño de la imagen. Si el archivo NO se puede interpretar como
                // imagen, NO bloquear la subida: se conserva el original. Se re-codifica y
                // guarda en .jpg sólo cuando el resultado es MENOR en bytes.
                try {
                    var comprimida = ComprimirImagenAJpeg(bytes);
                    // The replacement needs to be strictly smaller. For example, a 1,200,000-byte
                    // PNG re-encoded to 300,000 bytes is kept and recibo.png becomes recibo.jpg,
                    // while a JPEG that grows keeps its original bytes and name.
                    if (comprimida != null && comprimida.Length > 0 && comprimida.Length < bytes.Length) {
                        bytes = comprimida;
                        ext = ".jpg";
                        fileName = Path.ChangeExtension(fileName, ".jpg");
                    }
                } catch (Exception ex) {
                    _logger.LogWarning(ex, "[CR #{Id}] Optimización de imagen omitida (se guarda el original)", id);
                }
            } else if (ext == ".pdf") {
                // Comprimir el PDF con Ghostscript. Si Ghostscript falla o el resultado no
                // alcanza la reducción esperada, se conserva el PDF original.
                try {
                    var pdfComprimido = ComprimirPdfConGhostscript(bytes);
                    // The PDF is kept only if it at least halves in size. For a 4,000,000-byte
                    // original the result must be under 2,000,000 bytes, so a 2,500,000-byte
                    // result is discarded.
                    if (pdfComprimido != null && pdfComprimido.Length > 0 && pdfComprimido.Length < (long)(bytes.Length * 0.50D)) {
                        bytes = pdfComprimido;
                    }
                } catch (Exception ex) {
                    _logger.LogWarning(ex, "[CR #{Id}] Compresión de PDF omitida (se guarda el original)", id);
                }
            }

            // Si ya existe un archivo con el mismo nombre, se agrega una marca de tiempo.
            string rutaDestino = Path.Combine(carpeta, fileName);
            if (System.IO.File.Exists(rutaDestino))
            {
                string nombreBase = Path.GetFileNameWithoutExtension(fileName);
                // The suffix uses the possibly updated ext, giving names like
                // recibo_yyyyMMddHHmmss.jpg, and it only has one-second resolution.
                rutaDestino = Path.Combine(carpeta, $"{nombreBase}_{DateTime.Now:yyyyMMddHHmmss}{ext}");
            }
            await System.IO.File.WriteAllBytesAsync(rutaDestino, bytes);

            // With the 1,200,000 to 300,000 example, the log shows 292 KB and "(-878 KB)" because
            // of integer division. When nothing was saved, the suffix is empty.
            long ahorro = bytesOriginales - bytes.Length;
            _logger.LogInformation(
                "[CR #{Id}] Comprobante adjuntado por {Usuario}: {Archivo} ({Kb} KB){Ahorro}",
                id,
                User?.Identity?.Name ?? "desconocido",
                Path.GetFileName(rutaDestino),
                bytes.Length / 1024,
                ahorro <= 0 ? "" : $" (-{ahorro / 1024} KB)");

            // nombre is the final name on disk, which can differ from the uploaded one because of
            // the extension change or the timestamp.
            return Ok(new
            {
                success = true,
                message = "El comprobante se subió correctamente.",
                nombre = Path.GetFileName(rutaDestino),
                bytes = bytes.Length,
                bytesOriginal = bytesOriginales
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[CR #{Id}] Error al adjuntar archivo (SharePoint)", id);
            return StatusCode(500, new { success = false, message = "Error interno al subir el archivo." });
        }
    }


    /// <summary>Descarga el PDF del contrarecibo por folio. Los externos sólo pueden
    /// descargar los contrarecibos de los que son usuario-autoridad.</summary>
    [HttpGet("operacionescomerciales/contrarecibo/pdf/{folio}")]
    public async Task<IActionResult> DescargarPdfContraRecibo(string folio)
    {
        const string sql = @"
            SELECT TOP 1 ID_UsuarioAutoridad AS IdUsuarioAutoridad, RutaPDF
              FROM ContraRecibo WITH (NOLOCK)
             WHERE Folio = @folio";
        using var conn = new Microsoft.Data.SqlClient.SqlConnection(_connectionString);
        dynamic? registro = await conn.QueryFirstOrDefaultAsync(sql, new { folio });
        if (registro == null)
            return NotFound();
        // Dapper's untyped rows can be treated as a column-name dictionary, which allows the
        // lookups by key below.
        var fila = (IDictionary<string, object>)registro;

        if (!EsInterno())
        {
            string? claimUsuario = User.Claims.FirstOrDefault(c => string.Equals(c.Type, "IdInfoUsuario", StringComparison.OrdinalIgnoreCase))?.Value;
            object autoridad = fila["IdUsuarioAutoridad"];
            // The ownership test matches UsuarioPuedeAccederCR but is done inline, because the row
            // is looked up by folio instead of by id.
            if (autoridad == null || !long.TryParse(claimUsuario, out var idUsuario) || idUsuario <= 0 || idUsuario != Convert.ToInt64(autoridad))
                return Forbid();
        }

        string? rutaPdf = fila["RutaPDF"]?.ToString();
        // A blank path and a file that is gone from disk both return 404, the same as an unknown
        // folio.
        if (string.IsNullOrWhiteSpace(rutaPdf) || !System.IO.File.Exists(rutaPdf))
            return NotFound();
        // The whole file is loaded into memory and sent with no download file name.
        return File(System.IO.File.ReadAllBytes(rutaPdf), "application/pdf");
    }
}
