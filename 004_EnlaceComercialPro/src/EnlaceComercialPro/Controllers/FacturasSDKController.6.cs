using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/facturas-sdk")]
    [ApiController]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [Filters.RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Envia la factura timbrada (CFDi) por correo electronico al receptor.
        /// Lee XML y PDF generado del filesystem BriteVex o storage local.
        /// </summary>
        [HttpPost("enviar-email/{docId:long}")]
        public async Task<IActionResult> EnviarEmail(long docId, [FromBody] EnviarEmailFacturaRequest? req, [FromServices] SmtpEmailService emailService)
        {
            // A missing body becomes an empty request, so the request type's defaults decide the
            // account and which attachments are sent.
            req ??= new EnviarEmailFacturaRequest();
            // Non-positive ids are rejected before any database access.
            if (docId <= 0) return BadRequest(new { ok = false, error = "docId invalido." });

            try
            {
                // Dapper opens the closed connection for each query and closes it again; the using
                // disposes it when the action ends.
                using var db = new SqlConnection(_connectionString);

                // 1) Buscar factura + datos del cliente contables
                var fac = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT d.DocumentID, d.FolioPrefix, d.Folio, d.BusinessEntityID,
                           d.Total, d.SubTotal, d.DateDocument,
                           cfd.CFDIFolioFiscal AS UUID, cfd.CFDFileXML AS XmlPath, cfd.RFC AS RfcReceptor,
                           b.OfficialName AS Cliente,
                           ISNULL(m.BusinessEntityEmail,'') AS EmailPrincipal,
                           ISNULL(m.MainContactEmail,'') AS EmailContacto
                    FROM docDocument d
                    LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON cfd.DocumentID = d.DocumentID
                    LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON b.BusinessEntityID = d.BusinessEntityID
                    LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON m.BusinessEntityID = d.BusinessEntityID
                    WHERE d.DocumentID = @id AND d.DocumentTypeID = 5", new { id = docId });

                if (fac == null) return NotFound(new { ok = false, error = $"Factura #{docId} no encontrada (DocumentTypeID=5)." });

                // A UUID is present only when the CFD row exists and is stamped; the LEFT JOIN
                // gives null otherwise, and that is rejected.
                string uuid = ((string?)fac.UUID ?? "").Trim();
                if (string.IsNullOrWhiteSpace(uuid))
                    return BadRequest(new { ok = false, error = "La factura no esta timbrada (sin UUID). Timbrela primero." });

                // 2) Resolver destinatario
                string to = (req.To ?? "").Trim();
                // Recipient priority is the address in the request, then the entity's main email,
                // then the main contact email. ISNULL in the query turns missing emails into "".
                if (string.IsNullOrWhiteSpace(to))
                    to = ((string?)fac.EmailPrincipal ?? "").Trim();
                if (string.IsNullOrWhiteSpace(to))
                    to = ((string?)fac.EmailContacto ?? "").Trim();
                if (string.IsNullOrWhiteSpace(to))
                    return BadRequest(new { ok = false, error = "No hay email destinatario. Captura uno manualmente o registra el correo del cliente en BriteVex." });

                // 3) Resolver cuenta SMTP
                int accountId = req.AccountId;
                if (accountId <= 0)
                {
                    var accs = await emailService.GetAccountsAsync();
                    // The first active account is taken in whatever order GetAccountsAsync
                    // returns; an AccountId from the request is used without this check.
                    var defAcc = accs.FirstOrDefault(a => a.IsActive);
                    if (defAcc == null) return BadRequest(new { ok = false, error = "No hay cuenta SMTP activa configurada. Agrega una en /api/email/accounts." });
                    accountId = defAcc.AccountId;
                }

                // 4) Localizar XML y PDF en filesystem
                string folio = ((string?)fac.FolioPrefix ?? "") + ((object?)fac.Folio?.ToString() ?? "");
                string xmlPath = ((string?)fac.XmlPath ?? "").Trim();
                string? rfcRcp = ((string?)fac.RfcReceptor ?? "").Trim();

                byte[]? xmlBytes = null;
                byte[]? pdfBytes = null;

                // XML
                if (req.IncluirXml && !string.IsNullOrWhiteSpace(xmlPath))
                {
                    // A missing or unreadable XML is only logged; the request then depends on
                    // finding a PDF.
                    try { if (System.IO.File.Exists(xmlPath)) xmlBytes = await System.IO.File.ReadAllBytesAsync(xmlPath); else _logger.LogWarning("XML path no existe en filesystem para factura {Doc}: {Path}", docId, xmlPath); }
                    catch (Exception exx) { _logger.LogWarning(exx, "Lectura XML fallo para factura {Doc}", docId); }
                }

                // PDF: junto al XML, en rutas de BriteVex o generado desde el HTML
                if (req.IncluirPdf)
                {
                    try
                    {
                        // 1) Si XmlPath apunta a un .xml, el .pdf puede estar a lado con el mismo nombre
                        if (!string.IsNullOrWhiteSpace(xmlPath))
                        {
                            // ChangeExtension swaps only the extension, e.g. "C:\f\A123.xml"
                            // becomes "C:\f\A123.pdf".
                            string sibling = System.IO.Path.ChangeExtension(xmlPath, ".pdf");
                            if (System.IO.File.Exists(sibling)) pdfBytes = await System.IO.File.ReadAllBytesAsync(sibling);
                        }
                        // 2) Buscar en rutas de PDFs configuradas en BriteVex (orgBusinessEntityCFD.CFDDocumentsPath) un .pdf que termine en el folio
                        if (pdfBytes == null)
                        {
                            // Document folders of every business entity are scanned, not only this
                            // customer's, and the first folder yielding a match wins.
                            var paths = (await db.QueryAsync<string>(
                                "SELECT DISTINCT CFDDocumentsPath FROM orgBusinessEntityCFD WHERE CFDDocumentsPath IS NOT NULL AND CFDDocumentsPath <> ''")).ToList();
                            foreach (var basePath in paths)
                            {
                                if (string.IsNullOrWhiteSpace(basePath) || !System.IO.Directory.Exists(basePath)) continue;
                                try
                                {
                                    // Concat keeps order and enumerates lazily, so the "*-folio_*"
                                    // pattern is tried first and the looser "*folio*" scan runs
                                    // only when the first finds nothing.
                                    var candidates = System.IO.Directory.EnumerateFiles(basePath, "*-" + folio + "_*.pdf", System.IO.SearchOption.TopDirectoryOnly)
                                                          .Concat(System.IO.Directory.EnumerateFiles(basePath, "*" + folio + "*.pdf", System.IO.SearchOption.TopDirectoryOnly))
                                                          .FirstOrDefault();
                                    if (!string.IsNullOrEmpty(candidates) && System.IO.File.Exists(candidates))
                                    {
                                        pdfBytes = await System.IO.File.ReadAllBytesAsync(candidates);
                                        break;
                                    }
                                }
                                catch (Exception exx) { _logger.LogDebug(exx, "Scan PDF fallo en {Path}", basePath); }
                            }
                        }
                        // 3) Generar PDF desde HTML con wkhtmltopdf si esta instalado
                        if (pdfBytes == null && !string.IsNullOrWhiteSpace(xmlPath))
                        {
                            string htmlSibling = System.IO.Path.ChangeExtension(xmlPath, ".html");
                            if (System.IO.File.Exists(htmlSibling))
                            {
                                // Intentar wkhtmltopdf en varias rutas conocidas
                                string? wkPath = new[] {
                                    @"C:\Compac\ComercialSP\wkhtmltopdf\bin\wkhtmltopdf.exe",
                                    @"C:\Program Files (x86)\Compac\ComercialSP\wkhtmltopdf\bin\wkhtmltopdf.exe",
                                    @"C:\Program Files\Compac\ComercialSP\wkhtmltopdf\bin\wkhtmltopdf.exe"
                                }.FirstOrDefault(System.IO.File.Exists);
                                if (!string.IsNullOrEmpty(wkPath))
                                {
                                    try
                                    {
                                        // A GUID in the temp name keeps concurrent conversions of
                                        // the same invoice from sharing one output file.
                                        string outPdf = System.IO.Path.Combine(System.IO.Path.GetTempPath(), $"ecp_factura_{docId}_{Guid.NewGuid():N}.pdf");
                                        var psi = new System.Diagnostics.ProcessStartInfo
                                        {
                                            FileName = wkPath,
                                            Arguments = $"--enable-local-file-access --print-media-type --quiet --page-size A4 \"{htmlSibling}\" \"{outPdf}\"",
                                            UseShellExecute = false,
                                            CreateNoWindow = true,
                                            RedirectStandardError = true,
                                            RedirectStandardOutput = true
                                        };
                                        using var proc = System.Diagnostics.Process.Start(psi);
                                        if (proc != null)
                                        {
                                            await proc.WaitForExitAsync();
                                            // Success is judged by the output file existing, not
                                            // by the process exit code.
                                            if (System.IO.File.Exists(outPdf))
                                            {
                                                pdfBytes = await System.IO.File.ReadAllBytesAsync(outPdf);
                                                // A failed delete is ignored, so the temp PDF may
                                                // remain in the temp folder.
                                                try { System.IO.File.Delete(outPdf); } catch { }
                                                _logger.LogInformation("PDF generado via wkhtmltopdf para factura {Doc}: {Bytes} bytes", docId, pdfBytes.Length);
                                            }
                                            else
                                            {
                                                // Stderr is read only when no PDF came out, for the
                                                // warning log.
                                                string err = await proc.StandardError.ReadToEndAsync();
                                                _logger.LogWarning("wkhtmltopdf no produjo PDF para factura {Doc}. stderr: {Err}", docId, err);
                                            }
                                        }
                                    }
                                    catch (Exception exw) { _logger.LogWarning(exw, "Conversion wkhtmltopdf fallo para factura {Doc}", docId); }
                                }
                                else
                                {
                                    _logger.LogWarning("wkhtmltopdf.exe no encontrado en C:\\Compac\\ComercialSP\\wkhtmltopdf\\bin\\ ni Program Files variantes");
                                }
                            }
                        }
                        // A missing PDF never aborts the request; sending continues with whatever
                        // attachments were found.
                        if (pdfBytes == null) _logger.LogWarning("PDF no encontrado/generado para factura {Doc} folio {Folio}", docId, folio);
                    }
                    catch (Exception exx) { _logger.LogWarning(exx, "Lectura PDF fallo para factura {Doc}", docId); }
                }

                // 5) Componer cuerpo
                string cliente = ((string?)fac.Cliente ?? "").Trim();
                // A null Total is shown as 0.00 rather than failing the request.
                decimal total = Convert.ToDecimal((object?)fac.Total ?? 0m);
                // A null document date leaves the Fecha cell empty.
                string fechaFmt = ((DateTime?)fac.DateDocument)?.ToString("dd/MM/yyyy") ?? "";
                string customMsg = (req.MensajePersonalizado ?? "").Trim();

                // All free-text values are HTML-encoded; the date and total are formatted values.
                // The "$" before the total is literal text, and N2 uses the current culture, e.g.
                // 1234.5 shows as "$1,234.50 MXN".
                string htmlBody = $@"
<div style='font-family: Arial, sans-serif; color: #333; max-width: 600px; margin: 0 auto; border: 1px solid #ccc; border-radius: 8px; overflow: hidden; box-shadow: 0 4px 10px rgba(0,0,0,0.1);'>
    <div style='background-color: #0d6efd; padding: 20px; color: white; text-align: center;'>
        <h2 style='margin: 0;'>Factura CFDi 4.0</h2>
        <p style='margin: 5px 0 0;'>Folio: {System.Net.WebUtility.HtmlEncode(folio)}</p>
    </div>
    <div style='padding: 20px; background-color: #fcfcfc;'>
        <p>Estimado Cliente <strong>{System.Net.WebUtility.HtmlEncode(cliente)}</strong>,</p>
        <p>Le compartimos su comprobante fiscal digital (CFDi) timbrado ante el SAT.</p>
        {(string.IsNullOrEmpty(customMsg) ? "" : "<div style='background: #eef; padding: 15px; border-left: 4px solid #0d6efd; margin-bottom: 15px;'><i>" + System.Net.WebUtility.HtmlEncode(customMsg) + "</i></div>")}
        <table style='width: 100%; border-collapse: collapse; margin-top: 20px; font-size: 14px;'>
            <tr><td style='padding:6px;border-bottom:1px solid #eee;'><b>Receptor:</b></td><td style='padding:6px;border-bottom:1px solid #eee;'>{System.Net.WebUtility.HtmlEncode(cliente)}</td></tr>
            <tr><td style='padding:6px;border-bottom:1px solid #eee;'><b>RFC:</b></td><td style='padding:6px;border-bottom:1px solid #eee;'>{System.Net.WebUtility.HtmlEncode(rfcRcp)}</td></tr>
            <tr><td style='padding:6px;border-bottom:1px solid #eee;'><b>Fecha:</b></td><td style='padding:6px;border-bottom:1px solid #eee;'>{fechaFmt}</td></tr>
            <tr><td style='padding:6px;border-bottom:1px solid #eee;'><b>Folio fiscal (UUID):</b></td><td style='padding:6px;border-bottom:1px solid #eee;font-family:monospace;font-size:11px;'>{System.Net.WebUtility.HtmlEncode(uuid)}</td></tr>
            <tr><td style='padding:6px;'><b>Total:</b></td><td style='padding:6px;font-weight:bold;color:#198754;font-size:18px;'>${total:N2} MXN</td></tr>
        </table>
        <p style='font-size: 12px; color: #777; margin-top: 30px; text-align: center;'>
            Se adjunta el CFDi (XML y/o PDF representado).<br/>
            <i>Mensaje automatico generado por Enlace Comercial Pro. Por favor no responda directamente si este buzon no es monitoreado.</i>
        </p>
    </div>
</div>";

                var attachments = new List<(byte[] data, string fileName, string contentType)>();
                // Attachment names follow "CFDi_" + folio, plus "_" + RFC when present, e.g.
                // "CFDi_A123_R.xml" for folio "A123" and RFC "R".
                string baseFn = "CFDi_" + folio;
                if (!string.IsNullOrWhiteSpace(rfcRcp)) baseFn += "_" + rfcRcp;
                // Zero-length files are left out so empty attachments are never sent.
                if (xmlBytes != null && xmlBytes.Length > 0) attachments.Add((xmlBytes, baseFn + ".xml", "application/xml"));
                if (pdfBytes != null && pdfBytes.Length > 0) attachments.Add((pdfBytes, baseFn + ".pdf", "application/pdf"));

                // Either attachment alone is enough to send. With both IncluirXml and IncluirPdf
                // off, this branch is always reached.
                if (attachments.Count == 0)
                    return StatusCode(500, new { ok = false, error = "No se pudo leer XML ni PDF del filesystem BriteVex. Verifique que la factura este timbrada y los archivos existan en docDocumentCFD.CFDFileXML o en orgBusinessEntityCFD.CFDDocumentsPath." });

                // A send failure throws to the outer catch and becomes a 500 response.
                await emailService.SendEmailAsync(
                    accountId,
                    to,
                    "CFDi " + folio + " - " + cliente,
                    "Adjunto su CFDi " + folio + " timbrado ante el SAT.",
                    htmlBody,
                    attachments);

                _logger.LogInformation("Factura {Doc} folio {Folio} enviada por email a {To} (cuenta #{Acc}, {N} adjuntos)", docId, folio, to, accountId, attachments.Count);
                return Ok(new { ok = true, to, folio, uuid, accountId, attachmentNames = attachments.Select(a => a.fileName).ToList(), message = $"Factura {folio} enviada por correo a {to}." });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Fallo al enviar factura {Doc} por email", docId);
                return StatusCode(500, new { ok = false, error = "Error de envio: " + ex.Message });
            }
        }
    }
}
