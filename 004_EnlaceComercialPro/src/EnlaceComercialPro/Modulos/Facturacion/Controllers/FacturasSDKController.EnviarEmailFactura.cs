/*
 * Sends an issued invoice by e-mail after checking that the caller owns the document, that it has
 * a fiscal folio and is neither cancelled nor pending cancellation, and that the recipient is a
 * single well-formed address. The sender account comes from the SmtpEmailService list and is
 * limited to generic accounts or ones tied to the caller. Attachments are gathered in a fixed
 * order: the stamped XML, then a PDF taken from beside the XML, from configured folders or by
 * running an HTML-to-PDF converter, then an optional purchase-order copy from the IBuzonOCService
 * mailbox. After sending, the delivery is written to EmailLog and, when an order was given, linked
 * back to that order, with one SqlConnection serving the document lookup, the folder lookup and
 * the log write.
 */
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Security.Claims;
using System.Text.Json;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Models;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Request body. A null body is replaced by defaults, so an empty post sends the XML and
        /// PDF to the document's own address from an account chosen automatically.
        /// </summary>
        public class EnviarEmailFacturaRequest
        {
            public long DocumentoId { get; set; }
            /// <summary>
            /// Zero or less lets the endpoint pick the sender account. A positive value must name
            /// an active account the caller may use, or the request fails.
            /// </summary>
            public int AccountId { get; set; }
            /// <summary>
            /// Optional. A blank or missing value falls back to the receptor e-mail and then to the
            /// contact e-mail stored on the document.
            /// </summary>
            public string? To { get; set; }
            public string? MensajePersonalizado { get; set; }
            public bool IncluirPdf { get; set; } = true;
            public bool IncluirXml { get; set; } = true;
            /// <summary>
            /// Purchase-order number in the mailbox. Any value above zero attaches the linked order
            /// copy and, after sending, records the invoice against that order.
            /// </summary>
            public int AdjuntarOcBuzon { get; set; }
            public List<DestinatarioEmailFactura>? Destinatarios { get; set; }
            public string? EmpresaNombreEnvio { get; set; }
        }

        public class DestinatarioEmailFactura { public string? Nombre { get; set; } public string? Email { get; set; } }

        /// <summary>
        /// Validation failures return 400 with a success flag and a message, and a document owned
        /// by someone else returns 403. Any unexpected exception returns a generic 500, with the
        /// detail going only to the log.
        /// </summary>
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [HttpPost("enviar-email/{docId:long}")]
        public async Task<IActionResult> EnviarEmailFactura(long docId, [FromBody] EnviarEmailFacturaRequest req, [FromServices] SmtpEmailService emailService, [FromServices] IBuzonOCService buzon)
        {
            req ??= new EnviarEmailFacturaRequest();
            if (docId <= 0) return BadRequest(new { success = false, message = "DocumentoId requerido" });

            try
            {
                // The connection is shared by the document lookup, the PDF folder lookup and the
                // EmailLog write, and is disposed when the method returns.
                using var conn = new SqlConnection(_connectionString);
                var usuarioId = User.GetUsuarioId();

                var doc = await ObtenerDocumentoAsync(conn, docId);
                if (doc == null) return NotFound(new { success = false, message = $"DocumentoId {docId} no existe" });
                // Ownership is enforced only when a user id is resolved. A known id that differs
                // from the document's UsuarioId yields Forbid.
                if (usuarioId.HasValue && (long)doc.UsuarioId != usuarioId.Value) return Forbid();

                // The fiscal UUID is read from Folio. Without it the document has not been
                // stamped, and nothing is sent.
                var uuid = ((string?)doc.Folio ?? "").Trim();
                if (string.IsNullOrEmpty(uuid)) return BadRequest(new { success = false, message = "El documento no tiene folio fiscal todavía" });
                if (doc.FechaCancelacion != null)
                    return BadRequest(new { success = false, message = "La factura está cancelada; no se puede enviar por correo" });
                if (doc.CancelacionSolicitadaEn != null)
                    return BadRequest(new { success = false, message = "La factura tiene una cancelación en proceso; no se puede enviar por correo" });

                // Recipient precedence is request To, then ReceptorEmail, then EmailContacto, each
                // trimmed, so a request value made only of spaces counts as absent.
                var para = (req.To ?? "").Trim();
                if (string.IsNullOrEmpty(para)) para = ((string?)doc.ReceptorEmail ?? "").Trim();
                if (string.IsNullOrEmpty(para)) para = ((string?)doc.EmailContacto ?? "").Trim();
                if (string.IsNullOrEmpty(para)) return BadRequest(new { success = false, message = "No hay correo destino (ni en el request, ni en el receptor del documento)" });

                bool emailValido;
                try
                {
                    // Guard ANTES de MailAddress: sin esto, un string con CRLF embebido
                    // (p.ej. "x@y.com\r\nBcc: victima@otro.com") se parsea como válido y el
                    // header injection pasa hasta SmtpClient.To.Add.
                    emailValido = para.Length <= 254
                        && para.IndexOfAny(new[] { '\r', '\n', ',', ';', '<', '>', ' ' }) < 0
                        && new System.Net.Mail.MailAddress(para).Address == para;
                }
                catch { emailValido = false; }
                if (!emailValido)
                    return BadRequest(new { success = false, message = "El correo destino no es válido" });

                // Corre como el usuario autenticado. Elegimos la cuenta dentro de SU
                // scope: la pedida explícitamente si es asignable; si no, la genérica
                // (sin usuario) y como fallback otra asignable. Nunca una cuenta
                // personal ajena.
                var accountId = req.AccountId;
                var cuentas = await emailService.GetAccountsAsync();
                // This id is taken straight from the UsuarioId claim and is separate from the
                // ownership check above. An account with no UsuarioId is generic and assignable to
                // anyone; a personal account is assignable only when its owner equals this id.
                var miId = int.TryParse(User.FindFirst("UsuarioId")?.Value, out var _uid) ? (int?)_uid : null;
                bool CuentaAsignableAMi(SmtpEmailAccount a) =>
                    a.UsuarioId == null || (miId.HasValue && a.UsuarioId == miId.Value);
                // Example with accounts 1 (active, owner 7) and 2 (active, no owner): with
                // AccountId 0 the generic account 2 wins. With only account 1 present, caller 7
                // gets it and caller 9 gets 400. An explicit AccountId 1 from caller 9 is rejected
                // even though the account is active.
                if (accountId > 0)
                {
                    var pedida = cuentas.FirstOrDefault(a => a.AccountId == accountId && a.IsActive);
                    if (pedida == null || !CuentaAsignableAMi(pedida))
                        return BadRequest(new { success = false, message = "La cuenta de correo indicada no está disponible para tu usuario" });
                }
                else
                {
                    var propia = cuentas.FirstOrDefault(a => a.IsActive && !a.UsuarioId.HasValue)
                                 ?? cuentas.FirstOrDefault(a => a.IsActive && CuentaAsignableAMi(a));
                    if (propia == null)
                        return BadRequest(new { success = false, message = "No hay cuenta de correo disponible: configúrala en soporte o envía el AccountId" });
                    accountId = propia.AccountId;
                }

                // The display folio is Serie followed by FolioDocumento, so "A" and 15 give "A15".
                // It names the attachments and appears in the mail text, and it is empty when both
                // values are null.
                string folio = (string)(doc.Serie ?? "") + (doc.FolioDocumento?.ToString() ?? "");
                var razon = ((string?)doc.ReceptorRazon ?? "").Trim();
                var rfc = ((string?)doc.ReceptorRfc ?? "").Trim();
                // A missing total becomes 0. A missing currency defaults to MXN, and the currency
                // is upper-cased for display.
                var total = Convert.ToDecimal(doc.Total ?? 0m);
                var moneda = ((string?)doc.Moneda ?? "MXN").Trim().ToUpperInvariant();
                // The stamp date is formatted as day/month/year with 24-hour time. A null date
                // leaves its table cell empty.
                var fechaTimbre = ((DateTime?)doc.FechaFactura)?.ToString("dd/MM/yyyy HH:mm:ss") ?? "";

                byte[]? xmlBytes = null;
                byte[]? pdfBytes = null;
                var xmlRuta = ((string?)doc.FacturaXmlRuta ?? "").Trim();

                // XML problems never stop the send. A missing file or a read error is logged, and
                // the mail goes out without the XML.
                if (req.IncluirXml && !string.IsNullOrEmpty(xmlRuta))
                {
                    try
                    {
                        if (System.IO.File.Exists(xmlRuta))
                        {
                            xmlBytes = await System.IO.File.ReadAllBytesAsync(xmlRuta);
                        }
                        else
                        {
                            _logger.LogWarning("Doc {Id}: el XML timbrado no existe en {Ruta}", docId, xmlRuta);
                        }
                    }
                    catch (Exception ex) { _logger.LogWarning(ex, "Doc {Id}: no se pudo leer el XML timbrado", docId); }
                }

                // PDF sources are tried in order, and each later step runs only while pdfBytes is
                // still null: first a .pdf with the same name next to the XML, then the configured
                // folders, then conversion of a sibling .html file.
                if (req.IncluirPdf)
                {
                    try
                    {
                        if (!string.IsNullOrEmpty(xmlRuta))
                        {
                            var rutaPdf = Path.ChangeExtension(xmlRuta, ".pdf");
                            if (System.IO.File.Exists(rutaPdf))
                                pdfBytes = await System.IO.File.ReadAllBytesAsync(rutaPdf);
                        }

                        if (pdfBytes == null)
                        {
                            var carpetas = (await ObtenerCarpetasPdfAsync(conn)).ToList();
                            // Hyphens are removed so a UUID stored with dashes matches files named
                            // with the compact form. A compact value shorter than 32 characters
                            // skips every folder.
                            var uuidCompacto = uuid.Replace("-", "");
                            foreach (var carpeta in carpetas)
                            {
                                if (uuidCompacto.Length < 32 || string.IsNullOrEmpty(carpeta) || !Directory.Exists(carpeta)) continue;
                                try
                                {
                                    // Only the top level of each folder is searched, and the first
                                    // file whose name contains the compact UUID is used. An error
                                    // in one folder is logged at debug level and the next folder
                                    // is tried.
                                    var encontrado = Directory.EnumerateFiles(carpeta, "*" + uuidCompacto + "*.pdf", SearchOption.TopDirectoryOnly).FirstOrDefault();
                                    if (!string.IsNullOrWhiteSpace(encontrado) && System.IO.File.Exists(encontrado))
                                    {
                                        pdfBytes = await System.IO.File.ReadAllBytesAsync(encontrado);
                                        break;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    _logger.LogDebug(ex, "No se pudo buscar el PDF en {Carpeta}", carpeta);
                                }
                            }
                        }

                        if (pdfBytes == null && !string.IsNullOrEmpty(xmlRuta))
                        {
                            var rutaHtml = Path.ChangeExtension(xmlRuta, ".html");
                            if (System.IO.File.Exists(rutaHtml))
                            {
                                try
                                {
                                    // The converter is the first of these fixed locations that
                                    // exists. If none exists, conversion is skipped with a
                                    // warning.
                                    var conversor = new[]
                                    {
                                        @"C:\Program Files\wkhtmltopdf\bin\wkhtmltopdf.exe",
                                        @"C:\Program Files (x86)\wkhtmltopdf\bin\wkhtmltopdf.exe",
                                        @"C:\wkhtmltopdf\bin\wkhtmltopdf.exe",
                                    }.FirstOrDefault(System.IO.File.Exists);

                                    if (string.IsNullOrWhiteSpace(conversor))
                                    {
                                        _logger.LogWarning("No se encontró el conversor de HTML a PDF");
                                    }
                                    else
                                    {
                                        // A GUID in the temp file name keeps concurrent requests
                                        // for the same document from writing to the same output
                                        // file.
                                        var pdfTemporal = Path.Combine(Path.GetTempPath(), $"factura_{docId}_{Guid.NewGuid():N}.pdf");
                                        var psi = new ProcessStartInfo
                                        {
                                            FileName = conversor,
                                            UseShellExecute = false,
                                            CreateNoWindow = true,
                                            RedirectStandardError = true,
                                            RedirectStandardOutput = true,
                                        };
                                        // ArgumentList passes each path as its own argument, so
                                        // paths containing spaces need no quoting.
                                        psi.ArgumentList.Add(rutaHtml);
                                        psi.ArgumentList.Add(pdfTemporal);

                                        using var proceso = Process.Start(psi);
                                        if (proceso != null)
                                        {
                                            // Both redirected streams are read asynchronously so
                                            // the converter cannot block on a full output pipe.
                                            // Stdout is discarded and stderr is kept for the
                                            // failure log.
                                            _ = proceso.StandardOutput.ReadToEndAsync();
                                            var errorTask = proceso.StandardError.ReadToEndAsync();
                                            // The converter gets 60 seconds. On timeout the
                                            // process and its children are killed, and the output
                                            // file is still checked afterwards.
                                            using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(60)))
                                            {
                                                try
                                                {
                                                    await proceso.WaitForExitAsync(cts.Token);
                                                }
                                                catch (OperationCanceledException)
                                                {
                                                    try { proceso.Kill(true); } catch { }
                                                    _logger.LogWarning("Doc {Id}: la conversión a PDF excedió el tiempo límite", docId);
                                                }
                                            }

                                            if (System.IO.File.Exists(pdfTemporal))
                                            {
                                                pdfBytes = await System.IO.File.ReadAllBytesAsync(pdfTemporal);
                                                // The temporary PDF is deleted once read. A failed
                                                // delete is ignored and leaves the file in the temp
                                                // folder.
                                                try { System.IO.File.Delete(pdfTemporal); } catch { }
                                                _logger.LogInformation("Doc {Id}: PDF generado localmente ({Bytes} bytes)", docId, pdfBytes.Length);
                                            }
                                            else
                                            {
                                                // Stderr is logged only if its read has already
                                                // finished. Otherwise the warning carries an empty
                                                // string instead of waiting.
                                                var error = errorTask.IsCompleted ? errorTask.Result : "";
                                                _logger.LogWarning("Doc {Id}: no se generó el PDF. {Error}", docId, error);
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    _logger.LogWarning(ex, "No se pudo generar PDF local para doc {Id}", docId);
                                }
                            }
                        }

                        // A missing PDF is not an error here. The send continues with whatever
                        // attachments exist.
                        if (pdfBytes == null)
                            _logger.LogWarning("Doc {Id} ({Folio}): no se encontró PDF; se envía sin él", docId, folio);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "Doc {Id}: no se pudo obtener el PDF de la factura", docId);
                    }
                }

                var mensajeUsuario = (req.MensajePersonalizado ?? "").Trim();
                // Every value from the document or the request is HTML-encoded before insertion,
                // and the custom message block appears only when the trimmed text is non-empty.
                // The total uses N2 with the current culture, so 1234.5 shows as 1,234.50 under a
                // culture with comma grouping.
                var cuerpo =
                    $"<div style=\"font-family:Arial,Helvetica,sans-serif;font-size:14px;color:#202326\">" +
                    $"<h2 style=\"color:#7d5e38;margin:0 0 12px 0\">Factura {WebUtility.HtmlEncode(folio)}</h2>" +
                    $"<p>Estimado(a) {WebUtility.HtmlEncode(razon)}:</p>" +
                    $"<p>Le enviamos adjunta su factura electrónica (CFDI).</p>" +
                    $"{(string.IsNullOrWhiteSpace(mensajeUsuario) ? "" : "<div style=\"margin:0 0 18px 0;padding:12px 14px;border:1px solid #dfe3e6;border-left:5px solid #b5915f;background:#fbf7f2;border-radius:6px\"><p style=\"color:#7d5e38;letter-spacing:.3px;font-size:11px;text-transform:uppercase;font-weight:bold;margin:0 0 6px 0\">Mensaje del emisor</p><p style=\"margin:0\">" + WebUtility.HtmlEncode(mensajeUsuario) + "</p></div>")}" +
                    $"<table style=\"border-collapse:collapse;font-size:13px\">" +
                    $"<tr><td style=\"padding:4px 12px 4px 0;color:#5a5f63\">Receptor</td><td>{WebUtility.HtmlEncode(razon)}</td></tr>" +
                    $"<tr><td style=\"padding:4px 12px 4px 0;color:#5a5f63\">RFC</td><td>{WebUtility.HtmlEncode(rfc)}</td></tr>" +
                    $"<tr><td style=\"padding:4px 12px 4px 0;color:#5a5f63\">Fecha</td><td>{fechaTimbre}</td></tr>" +
                    $"<tr><td style=\"padding:4px 12px 4px 0;color:#5a5f63\">UUID</td><td>{WebUtility.HtmlEncode(uuid)}</td></tr>" +
                    $"<tr><td style=\"padding:4px 12px 4px 0;color:#5a5f63\">Total</td><td>{total:N2} {WebUtility.HtmlEncode(moneda)}</td></tr>" +
                    $"</table></div>";

                var adjuntos = new List<(byte[] Bytes, string FileName, string ContentType)>();
                // Attachment names share a stem: folio "A15" with RFC "ABC" gives CFDI_A15_ABC.xml
                // and CFDI_A15_ABC.pdf, and without an RFC the suffix is dropped. Empty byte
                // arrays are not attached.
                var stemNombre = "CFDI_" + folio;
                if (!string.IsNullOrEmpty(rfc)) stemNombre = stemNombre + "_" + rfc;
                if (xmlBytes != null && xmlBytes.Length > 0) adjuntos.Add((xmlBytes, stemNombre + ".xml", "application/xml"));
                if (pdfBytes != null && pdfBytes.Length > 0) adjuntos.Add((pdfBytes, stemNombre + ".pdf", "application/pdf"));

                var ocAdjunta = false;
                // The order copy is looked up only when at least one CFDI file is attached, and a
                // missing copy aborts with 400 before anything is sent. Slashes in the returned
                // name become underscores, so "12/B" gives OC_12_B.pdf, and a null name falls back
                // to the requested number.
                if (req.AdjuntarOcBuzon > 0 && adjuntos.Count > 0)
                {
                    var oc = await buzon.OcLigadaAFacturaAsync(req.AdjuntarOcBuzon, docId);
                    if (oc.Item1 == null || oc.Item1.Length == 0)
                        return BadRequest(new { success = false, message = "No se encontró la copia de la orden de compra en el buzón" });
                    var ocNombre = (oc.Item2 ?? req.AdjuntarOcBuzon.ToString()).Replace("/", "_");
                    adjuntos.Add((oc.Item1, "OC_" + ocNombre + ".pdf", "application/pdf"));
                    ocAdjunta = true;
                }

                // Reached when both files were disabled or not found. An order copy is never sent
                // alone, because it is only added to a list that already has a CFDI file.
                if (adjuntos.Count == 0)
                    return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, message = "No se encontraron PDF ni XML del CFDI (se intentó BD, generación local y SharedPath)" });

                // If sending throws, the outer handler returns 500, and neither EmailLog nor the
                // order link is written.
                await emailService.SendEmailAsync(
                    accountId,
                    para,
                    $"Factura {folio} - {razon}",
                    $"Factura {folio} adjunta",
                    cuerpo,
                    adjuntos);

                _logger.LogInformation("Factura {Id} ({Folio}) enviada por correo a {Para} (AccountId={Account}, Adjuntos={N})", docId, folio, para, accountId, adjuntos.Count);
                // A second entry, at warning level, records the sending user name, or "sistema"
                // when there is none, together with the UUID.
                _logger.LogWarning("EMAIL: {User} envió factura {Id} {Folio} ({UUID}) a {Para} con AccountId={Account}", User?.Identity?.Name ?? "sistema", docId, folio, uuid, para, accountId);

                // Registrar el envío en EmailLog con el destino real y la cuenta
                // que efectivamente se usó.
                try
                {
                    // The recipient is cut to 200 characters and the user name to 50 before
                    // logging. The order copy is required whenever AdjuntarOcBuzon is positive and
                    // files exist, so the "Orden de Compra + CFDI" label always comes with
                    // ocAdjunta true here. A logging failure only produces a warning, so the
                    // caller still gets success.
                    await EmailLogHelper.RegistrarLogAsync(conn, docId,
                        para.Length > 200 ? para[..200] : para,
                        User?.Identity?.Name is { Length: > 50 } ? User.Identity.Name[..50] : (User?.Identity?.Name ?? ""),
                        req.AdjuntarOcBuzon > 0 ? "Orden de Compra + CFDI" : "CFDI",
                        ocAdjunta);
                }
                catch (Exception exLog) { _logger.LogWarning(exLog, "Doc {Id}: no se pudo registrar en EmailLog (el envío sí salió)", docId); }

                // Ligar la factura a la OC del buzón que se indicó.
                if (req.AdjuntarOcBuzon > 0)
                {
                    // This call has no local handler. An exception from it is handled by the outer
                    // catch, which returns 500 after the mail has already been sent.
                    await buzon.RegistrarEnvioFacturaAsync(req.AdjuntarOcBuzon, folio, para, ocAdjunta,
                        User?.Identity?.Name ?? "");
                }

                // The response echoes the recipient actually used, the chosen account and the
                // attachment file names, so a caller that relied on defaults can see what was
                // picked.
                return Ok(new { success = true, to = para, folio, uuid, accountUsed = accountId, attachments = adjuntos.Select(a => a.FileName).ToList(), message = $"Factura {folio} enviada a {para}." });
            }
            catch (Exception ex)
            {
                // Only a generic message reaches the client. The exception detail is kept in the
                // log.
                _logger.LogError(ex, "Error enviando email de factura {Id}", docId);
                return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, message = "Error al enviar el email" });
            }
        }
    }
}
