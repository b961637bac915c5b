/*
 * Emails a contra-recibo with its printed PDF and optional user files. LeerAdjuntosAsync turns
 * uploaded files into Adjunto records, checking each extension against an allow-list and its bytes
 * against that extension, and must run first because EnviarAsync takes its list. EnviarAsync loads
 * the master and detail rows, builds the HTML body, and renders the print page to PDF in headless
 * Chromium using the caller's cookies. It then stores the files in the document folder, attaches
 * them loose or as one zip, and sends through SMTP. A failed PDF render or file save is only
 * logged, and the mail still goes out.
 */
using SynoBex.Modulos.Finanzas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

/// <summary>
/// Envía el PDF del contra-recibo por correo, con adjuntos opcionales.
/// </summary>
public class ContraReciboCorreoServicio
{
    private readonly SmtpEmailService _email;
    private readonly IContraReciboService _cr;
    private readonly ICompanyContext _empresa;
    private readonly ILogger<ContraReciboCorreoServicio> _logger;

    public ContraReciboCorreoServicio(SmtpEmailService email, IContraReciboService cr, ICompanyContext empresa, ILogger<ContraReciboCorreoServicio> logger)
    {
        _email = email;
        _cr = cr;
        _empresa = empresa;
        _logger = logger;
    }

    /// <summary>
    /// Holds the whole file in memory; Extension is lower-case with its leading dot and is reused
    /// for the stored file name.
    /// </summary>
    public sealed record Adjunto(string Nombre, string Extension, string ContentType, byte[] Datos);

    /// <summary>
    /// Pairs an HTTP status code with an anonymous body object for the caller to return.
    /// </summary>
    public sealed record Resultado(int Estado, object Cuerpo);

    /// <summary>Lee y clasifica los archivos adjuntos recibidos.</summary>
    public static async Task<(List<Adjunto> Adjuntos, string? Error)> LeerAdjuntosAsync(IList<IFormFile>? archivos)
    {
        var adjuntos = new List<Adjunto>();
        // A null upload list counts as no attachments, not as an error.
        if (archivos == null) return (adjuntos, null);
        // The limit is checked before empty entries are skipped, so those still count toward it.
        if (archivos.Count > ReglasContraReciboCorreo.MaxAdjuntos)
            return (null!, ReglasContraReciboCorreo.MsgDemasiados);

        foreach (var archivo in archivos)
        {
            // Null or zero-length files are skipped without an error.
            if (archivo == null || archivo.Length <= 0) continue;
            // Keeps only the last path segment of the client-supplied name.
            var nombreTal = Path.GetFileName(archivo.FileName ?? "");
            if (string.IsNullOrWhiteSpace(nombreTal)) continue;
            // Lower-casing lets "Factura.PDF" match the ".pdf" key.
            var extension = Path.GetExtension(nombreTal).ToLowerInvariant();
            if (!ArchivosContraRecibo.AdjuntosCorreo.TryGetValue(extension, out var contentType))
                return (null!, $"Tipo de archivo no permitido: {nombreTal}");
            using var ms = new MemoryStream();
            await archivo.CopyToAsync(ms);
            var datos = ms.ToArray();
            if (!ArchivosContraRecibo.ContenidoCoincide(extension, datos))
                return (null!, $"Contenido no válido para {nombreTal}.");
            adjuntos.Add(new Adjunto(nombreTal, extension, contentType, datos));
        }

        return (adjuntos, null);
    }

    public async Task<Resultado> EnviarAsync(
        int id, int accountId, string destino, string? mensaje, bool comprimir,
        List<Adjunto> adjuntos, HttpContext http)
    {
        try
        {
            dynamic maestro = await _cr.GetMaestroImpresionAsync(id);
            if (maestro == null)
                return new Resultado(StatusCodes.Status404NotFound, new { message = "No se encontró el contra-recibo." });

            var detalles = await _cr.GetDetallesImpresionAsync(id);
            string proveedor = (string?)maestro.ProveedorNombre ?? "";
            var partidas = new List<ReglasContraReciboCorreo.Partida>();
            foreach (dynamic d in detalles)
            {
                decimal monto = 0;
                // If parsing fails, monto stays 0. With the invariant culture and
                // NumberStyles.Any, "1,234.50" reads as 1234.50.
                decimal.TryParse(SqlHelper.Str((object)d.MontoMM) ?? "0", System.Globalization.NumberStyles.Any,
                    System.Globalization.CultureInfo.InvariantCulture, out monto);
                partidas.Add(new ReglasContraReciboCorreo.Partida(SqlHelper.Str((object)d.TipoSigno) ?? "", SqlHelper.Str((object)d.Concepto) ?? "", monto));
            }
            var htmlCorreo = ReglasContraReciboCorreo.Html(id, proveedor, mensaje, partidas);

            var adjuntosCorreo = new List<(byte[] Datos, string Nombre, string ContentType)>();
            // Null means rendering failed, and the mail is sent without the PDF.
            byte[]? pdf = await GenerarPdfPlaywrightAsync(id, http);
            // For id 42 the name is "ContraRecibo_42_" plus a two-digit year, month and day.
            if (pdf is { Length: > 0 }) adjuntosCorreo.Add((pdf, $"ContraRecibo_{id}_{DateTime.Now:yyMMdd}.pdf", "application/pdf"));

            if (adjuntos.Count > 0)
            {
                // Files are stored before sending, so they stay stored even if the send fails.
                GuardarAdjuntosEnExpediente(id, adjuntos);

                if (comprimir)
                {
                    // The entry names are read by position, in step with the adjuntos list.
                    var nombresEntradas = ReglasContraReciboCorreo.NombresZip(adjuntos.Select(a => (a.Nombre, a.Extension)));
                    using var zipMs = new MemoryStream();
                    // leaveOpen keeps zipMs usable, and disposing the archive writes the zip
                    // directory, so ToArray must come after this block.
                    using (var zip = new System.IO.Compression.ZipArchive(zipMs, System.IO.Compression.ZipArchiveMode.Create, leaveOpen: true))
                    {
                        for (int i = 0; i < adjuntos.Count; i++)
                        {
                            var entry = zip.CreateEntry(nombresEntradas[i], System.IO.Compression.CompressionLevel.Optimal);
                            using var entryStream = entry.Open();
                            await entryStream.WriteAsync(adjuntos[i].Datos, 0, adjuntos[i].Datos.Length);
                        }
                    }
                    // The zip takes its name from the first attachment, so "factura.xml" becomes
                    // "factura.zip".
                    adjuntosCorreo.Add((zipMs.ToArray(), Path.ChangeExtension(Path.GetFileNameWithoutExtension(adjuntos[0].Nombre), ".zip"), "application/zip"));
                }
                else
                {
                    foreach (var a in adjuntos)
                        adjuntosCorreo.Add((a.Datos, a.Nombre, a.ContentType));
                }
            }

            await _email.SendEmailAsync(accountId, destino, ReglasContraReciboCorreo.Asunto(id, proveedor), "", htmlCorreo, adjuntosCorreo);
            return new Resultado(StatusCodes.Status200OK, new { success = true, message = "Correo enviado correctamente." });
        }
        catch (Exception ex)
        {
            // Only the exception message is logged here, not the stack trace.
            _logger.LogError($"Error al enviar correo del contra-recibo #{id}: {ex.Message}");
            return new Resultado(StatusCodes.Status422UnprocessableEntity, new { success = false, message = "No se pudo enviar el correo." });
        }
    }

    /// <summary>Renderiza `/Finanzas/ContraRecibo/Imprimir/{id}` con Playwright para obtener su PDF.</summary>
    private async Task<byte[]?> GenerarPdfPlaywrightAsync(int id, HttpContext http)
    {
        try
        {
            using var playwright = await Microsoft.Playwright.Playwright.CreateAsync();
            await using var browser = await playwright.Chromium.LaunchAsync(new() { Headless = true });
            var ctx = await browser.NewContextAsync();
            // Copies the incoming cookies into the browser so the print page is requested with the
            // same session, scoped to the host name without its port.
            var cookies = http.Request.Cookies.Select(ck => new Microsoft.Playwright.Cookie { Name = ck.Key, Value = ck.Value, Domain = http.Request.Host.Host, Path = "/" }).ToList();
            if (cookies.Count > 0) await ctx.AddCookiesAsync(cookies);
            var page = await ctx.NewPageAsync();
            // Includes the port and PathBase, so an app hosted under a sub-path still resolves the
            // print URL.
            var host = http.Request.Scheme + "://" + http.Request.Host + http.Request.PathBase;
            // Waits for network activity to settle so the page is fully loaded before it is
            // printed.
            await page.GotoAsync($"{host}/Finanzas/ContraRecibo/Imprimir/{id}", new() { WaitUntil = Microsoft.Playwright.WaitUntilState.NetworkIdle });
            return await page.PdfAsync(new()
            {
                Format = "A4",
                Margin = new() { Top = "8mm", Bottom = "8mm", Left = "8mm", Right = "8mm" },
                PrintBackground = true
            });
        }
        catch (Exception ex)
        {
            _logger.LogWarning($"No se pudo generar el PDF del contra-recibo #{id}: {ex.Message}");
            return null;
        }
    }

    /// <summary>Guarda los adjuntos dentro del expediente documental del contra-recibo.</summary>
    private void GuardarAdjuntosEnExpediente(int id, List<Adjunto> adjuntos)
    {
        try
        {
            // Files go to one folder per current company and contra-recibo id.
            var carpeta = RepositorioDocumental.CarpetaDestinoDocumento(_empresa.EmpresaActual, id);
            if (!Directory.Exists(carpeta)) Directory.CreateDirectory(carpeta);
            foreach (var a in adjuntos)
            {
                var destino = Path.Combine(carpeta, a.Nombre);
                if (System.IO.File.Exists(destino))
                {
                    // On a name clash the timestamp and six GUID hex characters are appended, so
                    // "a.pdf" becomes "a_<yyMMddHHmmss>_<6 hex>.pdf".
                    destino = Path.Combine(carpeta, $"{Path.GetFileNameWithoutExtension(a.Nombre)}_{DateTime.Now:yyMMddHHmmss}_{Guid.NewGuid().ToString("N")[..6]}{a.Extension}");
                }
                // CreateNew throws if the path already exists rather than overwriting it.
                using var fs = new FileStream(destino, FileMode.CreateNew);
                fs.Write(a.Datos, 0, a.Datos.Length);
            }
        }
        catch (Exception ex)
        {
            // An exception stops the remaining files, while files already written are kept.
            _logger.LogError(ex, "Error al guardar adjuntos en expediente del contra-recibo #{Id}", id);
        }
    }
}
