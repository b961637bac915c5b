/*
 * Admin-only HTTP API for outgoing mail accounts and contra recibo notices. GetAccounts,
 * AddAccount and DeleteAccount list, insert and deactivate rows of SmtpEmailAccounts; the two
 * writes open their own SqlConnection per request, using a connection string read from
 * IConfiguration. EnviarContraRecibo loads a contra recibo through IContraReciboService and builds
 * an HTML summary from it. It then prints a PDF of a print route in headless Chromium, stores the
 * uploaded invoice files on local disk, optionally zips them, and hands everything to
 * SmtpEmailService. Failures in PDF printing or disk storage are only logged, so the email is
 * still sent.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services;
using SynoBex.Modulos.Finanzas.Servicios;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Configuration;
using Microsoft.Data.SqlClient;
using Dapper;
using System.Collections.Generic;
using System.Threading.Tasks;
using System;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// The roles form a comma-separated list, so holding any one of the three grants access to
    /// every action here.
    /// </summary>
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")] // Restricted to Admin
    [Route("api/email")]
    [ApiController]
    public class EmailController : ControllerBase
    {
        /// <summary>
        /// Supplies the stored accounts for GetAccounts and does the final send in
        /// EnviarContraRecibo.
        /// </summary>
        private readonly SmtpEmailService _emailService;
        private readonly IAIService _aiService;
        private readonly ILogger<EmailController> _logger;
        
        /// <summary>
        /// Provides the header and detail rows that fill the HTML table of a contra recibo.
        /// </summary>
        private readonly IContraReciboService _contraReciboService;

        public EmailController(SmtpEmailService emailService, IAIService aiService, ILogger<EmailController> logger, IContraReciboService contraReciboService)
        {
            _emailService = emailService;
            _aiService = aiService;
            _logger = logger;
            _contraReciboService = contraReciboService;
        }

        [HttpGet("accounts")]
        public async Task<IActionResult> GetAccounts()
        {
            // Each account is projected to an anonymous object with only id, display name and
            // address, so other stored fields never reach the JSON response.
            var accs = await _emailService.GetAccountsAsync();
            var list = new List<object>();
            foreach (var a in accs)
            {
                // Don't send passwords to frontend
                list.Add(new { a.AccountId, a.DisplayName, a.EmailAddress });
            }
            return Ok(list);
        }

        [HttpPost("accounts")]
        public async Task<IActionResult> AddAccount([FromBody] AddAccountRequest req, [FromServices] IConfiguration config)
        {
            // Only email and password are required; ImapServer and SmtpServer may arrive empty and
            // are stored as given.
            if (string.IsNullOrEmpty(req.Email) || string.IsNullOrEmpty(req.Password))
                return BadRequest();

            try
            {
                // The configuration is resolved per request through [FromServices], and the
                // connection is disposed by the using declaration when the method exits.
                var connStr = config.GetSecureConnectionString("ConexionZALSAZO");
                using var db = new SqlConnection(connStr);
                // Only the ciphertext from SecureConfigService.Encrypt is persisted, in the
                // EncryptedPassword column.
                var encrypted = SecureConfigService.Encrypt(req.Password);
                
                // DisplayName is fixed to 'Ventas' for every account added here, and no IsActive
                // value is supplied by this insert.
                var sql = @"INSERT INTO SmtpEmailAccounts (EmailAddress, DisplayName, ImapServer, SmtpServer, EncryptedPassword)
                               VALUES (@Email, 'Ventas', @Imap, @Smtp, @EncPass)";
                               
                // Dapper binds the anonymous object's properties to the @-parameters by name.
                await db.ExecuteAsync(sql, new 
                { 
                    Email = req.Email, 
                    Imap = req.ImapServer, 
                    Smtp = req.SmtpServer, 
                    EncPass = encrypted 
                });
                
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                // Any failure, including a connection or insert error, becomes a 500 whose body
                // carries the exception message.
                return StatusCode(500, new { message = ex.Message });
            }
        }

        [HttpDelete("accounts/{id}")]
        public async Task<IActionResult> DeleteAccount(int id, [FromServices] IConfiguration config)
        {
            try
            {
                var connStr = config.GetSecureConnectionString("ConexionZALSAZO");
                using var db = new SqlConnection(connStr);
                // The row is kept and only flagged inactive; because the affected row count is not
                // checked, an unknown id still returns success.
                var sql = "UPDATE SmtpEmailAccounts SET IsActive = 0 WHERE AccountId = @Id";
                await db.ExecuteAsync(sql, new { Id = id });
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                // Same error shape as AddAccount: status 500 with the exception message.
                return StatusCode(500, new { message = ex.Message });
            }
        }

        // CONTRA RECIBO HTML BUILDER HTTP ENDPOINT
        [NonAction] // served by Modulos/Finanzas ContraReciboCorreoController
        [HttpPost("enviar-contrarecibo/{id}")]
        [IgnoreAntiforgeryToken]
        [RequestSizeLimit(104857600)] // 100MB payload limit
        [RequestFormLimits(MultipartBodyLengthLimit = 104857600)] // 100MB Multi-Part Limit
        public async Task<IActionResult> EnviarContraRecibo(int id, [FromForm] SendContraReciboRequest req)
        {
            // Only the recipient is validated here; AccountId is passed to the sender unchecked
            // and is 0 when the form omits it.
            if (string.IsNullOrEmpty(req.To))
                return BadRequest(new { message = "Se requiere un correo de destino." });

            try
            {
                // 1. Extract full data for HTML table
                var cabecera = await _contraReciboService.GetMaestroImpresionAsync(id);
                // Returns 404 before any detail query, PDF rendering or file handling happens.
                if (cabecera == null) return NotFound(new { message = "Contra Recibo no encontrado." });

                var detalles = await _contraReciboService.GetDetallesImpresionAsync(id);
                // cabecera is dynamic, so these casts and the ToString format are resolved at run
                // time; a FechaCR date of 5 March prints as 05/03 followed by the year.
                string cliente = (string)cabecera.OfficialName;
                string fechaCR = (string)cabecera.FechaCR.ToString("dd/MM/yyyy");
                string planta = (string)cabecera.Planta;
                string htmlDetalles = "";
                // Running total of the parsed row amounts, shown in the final TOTAL AMORTIZADO
                // row.
                decimal suma = 0;

                foreach (var d in detalles)
                {
                    decimal tot = 0;
                    // Each Total is turned into text and parsed with the invariant culture; a null
                    // Total becomes "0", and a failed parse leaves tot at 0 while the row is still
                    // added. For example 1234.5 parses to 1234.5 and is shown as $1,234.50 where
                    // the current culture groups with commas.
                    decimal.TryParse(d.Total?.ToString() ?? "0", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out tot);
                    suma += tot;
                    // One table row is appended per detail; the folio and invoice date are
                    // inserted into the HTML as they come.
                    htmlDetalles += $@"
                        <tr>
                            <td style='padding: 10px; border-bottom: 1px solid #eee;'>{d.FolioFactura}</td>
                            <td style='padding: 10px; border-bottom: 1px solid #eee;'>{d.FechaFactura}</td>
                            <td style='padding: 10px; border-bottom: 1px solid #eee; text-align: right;'>${tot:N2}</td>
                        </tr>";
                }

                // 2. Build HTML Template
                string htmlPlantilla = $@"
                    <div style='font-family: Arial, sans-serif; color: #333; max-width: 600px; margin: 0 auto; border: 1px solid #ccc; border-radius: 8px; overflow: hidden; box-shadow: 0 4px 10px rgba(0,0,0,0.1);'>
                        <div style='background-color: #0d6efd; padding: 20px; color: white; text-align: center;'>
                            <h2 style='margin: 0;'>Notificación de Contra Recibo</h2>
                            <p style='margin: 5px 0 0;'>Folio Interno: #{id}</p>
                        </div>
                        <div style='padding: 20px; background-color: #fcfcfc;'>
                            <p>Estimado Cliente <strong>{cliente}</strong>,</p>
                            <p>Le informamos que se ha procesado su Contra Recibo. Sus documentos han sido recibidos exitosamente para proceso de pago.</p>
                            {(string.IsNullOrEmpty(req.MensajePersonalizado) ? "" : $"<div style='background: #eef; padding: 15px; border-left: 4px solid #0d6efd; margin-bottom: 15px;'><i>{req.MensajePersonalizado}</i></div>")}
                            <table style='width: 100%; border-collapse: collapse; margin-top: 20px; font-size: 14px;'>
                                <tr style='background-color: #f1f3f5;'>
                                    <th style='padding: 10px; text-align: left; border-bottom: 2px solid #ccc;'>Factura</th>
                                    <th style='padding: 10px; text-align: left; border-bottom: 2px solid #ccc;'>Fecha</th>
                                    <th style='padding: 10px; text-align: right; border-bottom: 2px solid #ccc;'>Total</th>
                                </tr>
                                {htmlDetalles}
                                <tr>
                                    <td colspan='2' style='padding: 10px; text-align: right; font-weight: bold;'>TOTAL AMORTIZADO:</td>
                                    <td style='padding: 10px; text-align: right; font-weight: bold; color: #198754; font-size: 16px;'>${suma:N2}</td>
                                </tr>
                            </table>
                            <p style='font-size: 12px; color: #777; margin-top: 30px; text-align: center;'>
                                Se adjunta el recibo formalizado en PDF original de Enlace Comercial Pro.<br/>
                                <i>Mensaje automático. Por favor no responda directamente si no es monitoreado.</i>
                            </p>
                        </div>
                    </div>";

                // 3. Generate Ghost PDF using Playwright directly mimicking the Silent background route
                byte[]? pdfAnexo = null;
                // The whole PDF step is guarded so a browser or navigation failure only logs a
                // warning and leaves pdfAnexo null.
                try
                {
                    using var playwright = await Microsoft.Playwright.Playwright.CreateAsync();
                    // The browser is disposed in the finally below even if page work throws; the
                    // Playwright instance is disposed by its using declaration.
                    var browser = await playwright.Chromium.LaunchAsync(new Microsoft.Playwright.BrowserTypeLaunchOptions { Headless = true });
                    try
                    {
                        var context = await browser.NewContextAsync();
                        var cookieList = new List<Microsoft.Playwright.Cookie>();
                        // Every cookie of the incoming request is copied into the browser context
                        // for the current host, with path "/", so the print request carries the
                        // same cookies as the caller.
                        foreach (var c in HttpContext.Request.Cookies)
                        {
                            cookieList.Add(new Microsoft.Playwright.Cookie 
                            { 
                                Name = c.Key, 
                                Value = c.Value, 
                                Domain = HttpContext.Request.Host.Host, 
                                Path = "/" 
                            });
                        }
                        // AddCookiesAsync is skipped when the request had no cookies.
                        if (cookieList.Count > 0) await context.AddCookiesAsync(cookieList);

                        var page = await context.NewPageAsync();
                        string baseUrl = $"{HttpContext.Request.Scheme}://{HttpContext.Request.Host}{HttpContext.Request.PathBase}";
                        string url = $"{baseUrl}/api/EnlaceComercialPro/imprimir-formato/{id}";
                        
                        // Printing waits for the NetworkIdle state, so resources the page loads
                        // are in place before the PDF is taken.
                        await page.GotoAsync(url, new Microsoft.Playwright.PageGotoOptions { WaitUntil = Microsoft.Playwright.WaitUntilState.NetworkIdle });
                        // Prints the loaded page as A4 with 20px margins on all sides;
                        // PrintBackground keeps background colours in the output.
                        pdfAnexo = await page.PdfAsync(new Microsoft.Playwright.PagePdfOptions
                        {
                            Format = "A4",
                            Margin = new Microsoft.Playwright.Margin { Top = "20px", Bottom = "20px", Left = "20px", Right = "20px" },
                            PrintBackground = true
                        });
                    }
                    finally { await browser.DisposeAsync(); }
                }
                catch (Exception ex)
                {
                    // Log but continue if PDF fails so email isn't completely lost
                    _logger.LogWarning($"Error en Ghost PDF para CR {id}: {ex.Message}");
                }

                // Each attachment is a tuple of bytes, file name and MIME type, passed as-is to
                // SendEmailAsync.
                var listaAnexos = new List<(byte[] bytes, string fileName, string contentType)>();

                // 1. Anexar la impresión del PDF
                if (pdfAnexo != null && pdfAnexo.Length > 0)
                {
                    // Attached only when printing produced bytes; the name combines the id with
                    // the server's local date in yyyyMMdd form.
                    listaAnexos.Add((pdfAnexo, $"Contra_Recibo_{id}_{DateTime.Now:yyyyMMdd}.pdf", "application/pdf"));
                }

                // 2. ANEXAR LOS ARCHIVOS ORIGINALES DE LAS FACTURAS (XMLs y PDFs)
                if (req.Adjuntos != null && req.Adjuntos.Count > 0)
                {
                    // A. RESGUARDO FÍSICO EN DISCO DURO LOCAL
                    try 
                    {
                        // Each contra recibo gets its own folder under a fixed local path, created
                        // on first use.
                        string bovedaCentral = $@"C:\EnlaceComercialPro\Evidencias_CR\{id}";
                        if (!System.IO.Directory.Exists(bovedaCentral))
                            System.IO.Directory.CreateDirectory(bovedaCentral);

                        // The root is normalized to end in one separator, so the prefix check
                        // below cannot match a sibling folder: root ...\57\ does not prefix
                        // ...\570\x.pdf.
                        var raizBoveda = System.IO.Path.GetFullPath(bovedaCentral).TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;

                        foreach (var file in req.Adjuntos)
                        {
                            if (file.Length > 0)
                            {
                                // Only the final name segment of the uploaded file name is kept,
                                // so a name like ..\..\x.xml becomes x.xml; names with no file
                                // part are skipped.
                                var nombreArchivo = System.IO.Path.GetFileName(file.FileName);
                                if (string.IsNullOrEmpty(nombreArchivo))
                                    continue;

                                var rutaFisica = System.IO.Path.GetFullPath(System.IO.Path.Combine(raizBoveda, nombreArchivo));
                                // Skips any file whose resolved path falls outside this receipt's
                                // folder.
                                if (!rutaFisica.StartsWith(raizBoveda, StringComparison.OrdinalIgnoreCase))
                                    continue;
                                // FileMode.Create overwrites a previously stored file of the same
                                // name in this folder.
                                using (var streamBoveda = new System.IO.FileStream(rutaFisica, System.IO.FileMode.Create))
                                {
                                    await file.CopyToAsync(streamBoveda);
                                }
                            }
                        }
                    } 
                    catch (Exception hdEx) 
                    {
                        // A disk failure stops storing the remaining files but not the email;
                        // files already written stay on disk.
                        _logger.LogWarning($"Fallo al resguardar la evidencia física en Disco Duro (CR {id}): {hdEx.Message}");
                    }

                    // B. PROCESAMIENTO BUFFER PARA EL CORREO ELECTRÓNICO
                    if (req.ComprimirAdjuntos)
                    {
                        using var zipStream = new System.IO.MemoryStream();
                        // leaveOpen is true so zipStream survives the archive's disposal, which
                        // writes the zip's central directory; the bytes are read only after this
                        // block ends.
                        using (var archive = new System.IO.Compression.ZipArchive(zipStream, System.IO.Compression.ZipArchiveMode.Create, true))
                        {
                            foreach (var file in req.Adjuntos)
                            {
                                if (file.Length > 0)
                                {
                                    // Entry names use the client-supplied FileName unchanged, and
                                    // empty files are left out of the archive.
                                    var zipEntry = archive.CreateEntry(file.FileName, System.IO.Compression.CompressionLevel.Optimal);
                                    using (var entryStream = zipEntry.Open())
                                    {
                                        await file.CopyToAsync(entryStream);
                                    }
                                }
                            }
                        }
                        zipStream.Position = 0;
                        // The zip is named after the first uploaded file even when that file was
                        // empty and skipped, e.g. F123.pdf gives F123.zip.
                        var nombreZip = System.IO.Path.GetFileNameWithoutExtension(req.Adjuntos[0].FileName) + ".zip";
                        listaAnexos.Add((zipStream.ToArray(), nombreZip, "application/zip"));
                    }
                    else
                    {
                        // Without compression, each non-empty file is attached separately with its
                        // own name and content type.
                        foreach (var file in req.Adjuntos)
                        {
                            if (file.Length > 0)
                            {
                                using var memStream = new System.IO.MemoryStream();
                                await file.CopyToAsync(memStream);
                                listaAnexos.Add((memStream.ToArray(), file.FileName, file.ContentType));
                            }
                        }
                    }
                }

                // 4. Send Email using the Multi-Attachment Wrapper
                await _emailService.SendEmailAsync(
                    req.AccountId,
                    req.To,
                    $"Acuse / Contra Recibo #{id} - {cliente}",
                    $"Verifique su Contra Recibo en Formato Html",
                    htmlPlantilla,
                    listaAnexos
                );

                // Success is reported even when the PDF step failed and only the HTML and invoice
                // files were sent.
                return Ok(new { success = true, message = "Contra Recibo y PDF enviados exitosamente." });
            }
            catch (Exception ex)
            {
                // Any error not caught by the inner blocks, including from the detail queries or
                // the send, is logged and returned as a 500 with the exception message.
                _logger.LogError($"Error al enviar Contra Recibo {id}: {ex.Message}");
                return StatusCode(500, new { success = false, message = "Error de Servidor: " + ex.Message });
            }
        }

        /// <summary>
        /// JSON body for AddAccount; fields left out of the request keep their empty-string
        /// defaults instead of null.
        /// </summary>
        public class AddAccountRequest
        {
            public string Email { get; set; } = string.Empty;
            public string Password { get; set; } = string.Empty;
            public string ImapServer { get; set; } = string.Empty;
            public string SmtpServer { get; set; } = string.Empty;
        }

        /// <summary>
        /// Form-bound request for EnviarContraRecibo, which arrives as multipart form data because
        /// it carries uploaded files.
        /// </summary>
        public class SendContraReciboRequest
        {
            public int AccountId { get; set; }
            public string To { get; set; } = string.Empty;
            public string MensajePersonalizado { get; set; } = string.Empty;
            /// <summary>
            /// Defaults to true, so attachments are zipped unless the form sends false.
            /// </summary>
            public bool ComprimirAdjuntos { get; set; } = true;
            
            // Lista Múltiple: Aquí capturamos todas las facturas PDF y XML enviadas desde JS
            public List<Microsoft.AspNetCore.Http.IFormFile> Adjuntos { get; set; } = new List<Microsoft.AspNetCore.Http.IFormFile>();
        }
    }
}
