/*
 * POST api/facturas-sdk/enviar-email/{docId}, moved here unchanged from FacturasSDKController.cs so the
 * rest of that part builds: it is written against another generation's mail stack (SendFacturaEmailAsync,
 * EmailTemplateService, FacturaElectronicaController(string), IBuzonOCService.DespacharSDKAsync) that no
 * copy in the repository has. It stays out of the build (see README); the route is served by the EnviarEmailFactura piece's action,
 * whose request (EnviarEmailFacturaRequest) carries this version's Destinatarios and EmpresaNombreEnvio too.
 */
using System;
using System.Text;
using Dapper;
using global::Microsoft.AspNetCore.Authorization;
using global::Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Claims;
using System.Text.Json;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using global::Microsoft.AspNetCore.Http;
using global::Microsoft.AspNetCore.RateLimiting;
using global::Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        // ──────────────────────────────────────────────────────────────────
        // POST api/facturas-sdk/enviar-email/{docId}
        // Genera el XML timbrado in-memory y lo envía por SMTP al email
        // del cliente.
        // ──────────────────────────────────────────────────────────────────
        [HttpPost("enviar-email/{docId:long}")]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        [EnableRateLimiting("HeavyOpPolicy")]
        [Authorize(Policy = "Interno")]
        [RequiresPermission("FacturasSDK")]
        public async Task<IActionResult> EnviarEmail(
            long docId,
            [Microsoft.AspNetCore.Mvc.FromBody] EnviarEmailFacturaRequest req,
            [Microsoft.AspNetCore.Mvc.FromServices] EnlaceComercialPro.Services.SmtpEmailService emailService,
            [Microsoft.AspNetCore.Mvc.FromServices] EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC.IBuzonOCService buzon)
        {
            // Every entry, not just the first, must carry a non-blank email; otherwise nothing is
            // sent and 400 is returned.
            if (req.Destinatarios == null || req.Destinatarios.Count == 0 ||
                req.Destinatarios.Any(d => string.IsNullOrWhiteSpace(d.Email)))
                return BadRequest(new { error = "Indica al menos un destinatario con correo válido" });

            await using var cx = new SqlConnection(_connectionString);
            await cx.OpenAsync();

            // Uses the same LEFT JOINs as GetDestinatario, plus stamping fields. A missing
            // document yields the default tuple, with every field null.
            var doc = await cx.QueryFirstOrDefaultAsync<(string Estatus, string Version, string UUID, string Serie, int? Folio, string CtaCliente, string RazonSocial, string EmailDestino, string ClientEmail)>(
                $@"SELECT TOP 1 d.Estatus,d.wCFDIVersion AS Version,d.wUUID AS UUID,d.Serie,d.Folio,d.wCtaCliente,dest.{EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.Columns.RAZON_SOCIAL} AS RazonSocial,
                          dest.{EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.Columns.EMAIL} AS EmailDestino,
                          ent.{EnlaceComercialPro.Modules.Commercial.Data.CrmCliente.Columns.EMAIL} AS ClientEmail
                   FROM dvc_Documentos d
                   LEFT JOIN {EnlaceComercialPro.Modules.Commercial.Data.CrmCliente.TableName} ent ON ent.{EnlaceComercialPro.Modules.Commercial.Data.CrmCliente.Columns.CTA_CLIENTE} = d.wCtaCliente
                   LEFT JOIN {EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.TableName} dest ON dest.{EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.Columns.CTA_CLIENTE} = d.wCtaCliente
                        AND dest.{EnlaceComercialPro.Modules.Commercial.Data.CrmClienteDestinatario.Columns.NUM_DESTINATARIO} = d.wNoDestinatario
                   WHERE d.DocumentoId = @DocId",
                new { DocId = docId });

            // Comparing against default catches the no-row case, because QueryFirstOrDefault on a
            // value tuple returns default when nothing matches.
            if (doc == default) return NotFound(new { error = "Factura no encontrada" });
            // Only TIMBRADO documents go out. A preview-stamped one also passes, and is flagged
            // through esPreviewEmail below.
            if (!string.Equals(doc.Estatus, "TIMBRADO", StringComparison.Ordinal))
                return BadRequest(new { error = $"Factura en estatus {doc.Estatus}; sólo se envían las TIMBRADAS" });
            // The preview flag drives both how DescargarXml builds the XML and the esPreview
            // argument to the mail service, so the two always agree.
            var estadoTimbreEmail = await ObtenerEstadoTimbreAsync(cx, docId);
            var esPreviewEmail = string.Equals(estadoTimbreEmail, "PREVIEW", StringComparison.OrdinalIgnoreCase);

            // Índice 0 = cliente (pre-relleno por front). 1..n = Interesado SOLICITUD_COTIZACION.
            var clienteDestino = req.Destinatarios[0];
            // Each fallback applies only when the previous value is null. An empty but non-null
            // Nombre trims to "" and is kept, so the chain does not move on to RazonSocial.
            var nombreCliente = clienteDestino.Nombre?.Trim()
                ?? doc.RazonSocial?.Trim()
                ?? $"Cliente {doc.CtaCliente}";
            // The email typed in the request is offered first, then the recipient's stored email,
            // then the client's.
            var emailCliente = SmtpEmailService.ResolverEmailDestino(clienteDestino.Email, doc.EmailDestino, doc.ClientEmail);
            if (string.IsNullOrWhiteSpace(emailCliente))
                return BadRequest(new { error = "El cliente no tiene email registrado; captúralo en el campo email antes de enviar" });

            // Generar XML INTERNAMENTE (no depender del usuario)
            var pdfCtrl = new FacturaElectronicaController(_connectionString);
            // El XML timbrado es el único documento fiscal válido para terceros.
            // La representación impresa solo se entrega desde los endpoints de
            // impresión autenticados; nunca se adjunta automáticamente a un
            // correo externo porque eso permite reenviar una versión ajena al
            // pipeline de timbrado/cancelación.
            var pdfBytes = Array.Empty<byte>();
            // Builds the XML through FacturaElectronicaController. Any result other than a file
            // stream, such as an error result, ends the request with 502 before any mail is sent.
            var xmlRes = await pdfCtrl.DescargarXml(docId, preview: esPreviewEmail);
            if (xmlRes is not FileStreamResult xf)
                return StatusCode(502, new { error = "No pude generar el XML timbrado" });

            // Leer XML content
            string xmlContent;
            // Copies the whole stream into memory and decodes it as UTF-8, because the mail
            // service takes the XML as a string.
            await using (var ms = new MemoryStream())
            {
                await xf.FileStream.CopyToAsync(ms);
                xmlContent = System.Text.Encoding.UTF8.GetString(ms.ToArray());
            }

            // Enviar por SMTP (correo principal al cliente con XML como adjunto)
            try
            {
                // This is the main send to the client. A false result or an exception returns 502
                // right away, so the extra recipients, the mailbox steps and the queue record are
                // all skipped.
                var (success, error) = await emailService.SendFacturaEmailAsync(
                    recipientEmails: new List<string> { emailCliente },
                    clientName: nombreCliente,
                    invoiceXmlContent: xmlContent,
                    facturaSerieFolio: $"{doc.Serie}-{doc.Folio}",
                    invoicePdfBytes: pdfBytes.Length > 0 ? pdfBytes : null,
                    tipoCfdi: null,
                    email: null,
                    esPreview: esPreviewEmail,
                    empresaDisplayNameOverride: req.EmpresaNombreEnvio,
                    overrideCfdiReceptor: null);

                if (!success)
                    return StatusCode(502, new { error = $"No se pudo enviar el email: {error ?? "error desconocido"}" });
            }
            catch (Exception ex)
            {
                Debug.WriteLine($"[EnviarEmail] Error SMTP: {ex}");
                return StatusCode(502, new { error = $"Error SMTP: {ex.Message}" });
            }

            // Enviar copias visuales a destinatarios adicionales sin adjuntar
            // PDF/XML (página "QUIÉNES LO AVALAN?"). Se usan las plantillas
            // independientes; si no quedan disponibles se envía un aviso
            // mínimo con el enlace a las cotizaciones.
            var usuarioEnvio = User?.FindFirstValue(ClaimTypes.Name)
                               ?? User?.FindFirst("UserName")?.Value
                               ?? "facturacion";
            // Counts only the extra recipients whose SendEmailAsync returned true. It feeds the
            // summary text at the end.
            int enviosAdicionales = 0;
            if (req.Destinatarios.Count > 1)
            {
                // The template is rendered once, with every placeholder empty, and reused for
                // every extra recipient that is not yet in the mailbox.
                var plantillaAdicional = EmailTemplateService.Render(
                    EmailTemplateService.Keys.NOTIFICACION_AVAL_RECIBIDO,
                    new Dictionary<string, string>
                    {
                        ["a_nombre"] = "", ["nombre"] = "", ["segmento_propuesta"] = "",
                        ["fecha_recepcion"] = "", ["telefono"] = ""
                    });
                // Skips index 0, which is the client already emailed above. Each extra recipient
                // is handled independently, and its failures do not stop the loop.
                foreach (var d in req.Destinatarios.Skip(1))
                {
                    if (string.IsNullOrWhiteSpace(d.Email)) continue;
                    var destFinal = d.Email.Trim();

                    // Estado "Esperando aval" SOLO si no está en la lista del buzón.
                    // Si ya está → "Enviando acceso" (acceso a la cotización).
                    bool yaEnBuzon = false;
                    try
                    {
                        // Matches case-insensitively by lowering both the column and the
                        // parameter. If the query fails, yaEnBuzon stays false and the recipient
                        // is treated as new.
                        yaEnBuzon = await cx.ExecuteScalarAsync<int>(
                            @"SELECT TOP 1 1 FROM crm_EmailDestinatario d
                              JOIN crm_EmailCola q ON q.QueueId = d.QueueId
                              WHERE q.TipoEntidad IN ('LEAD','COTIZACION','EVENTO')
                                AND LOWER(d.Email) = @em",
                            new { em = destFinal.ToLowerInvariant() }) > 0;
                    }
                    catch (Exception) { /* best effort */ }

                    // ACK LEAD/COTIZACION al buzón + ACK/invitación CRM
                    try
                    {
                        var nombreDestino = d.Nombre?.Trim() ?? "";
                        string? accesoUrl = null, password2fa = null;
                        // The access URL and 2FA password are taken only when the dispatch reports
                        // Despachada; otherwise both stay null for ProcesarYNotificarAsync.
                        var modulos = ObtenerModulosDelUsuario();
                        var sdkResult = await buzon.DespacharSDKAsync(
                            emailDestino: d.Email,
                            nombreDestino: nombreDestino,
                            usuarioAccion: usuarioEnvio,
                            modulosDelUsuario: modulos);
                        if (sdkResult.Despachada)
                        {
                            accesoUrl = sdkResult.AccesoUrl;
                            password2fa = sdkResult.Password2FA;
                        }

                        // LEAD/COTIZACION: solo "← Pendiente" (esperando aval)
                        // si NO está ya en el buzón. Si está, la página "Cargando para el aval"
                        // se encarga de enviar "→ OC adicional" con acceso a cotización firmada.
                        if (!yaEnBuzon)
                        {
                            // A pending record is registered only for recipients not already found
                            // in the mailbox.
                            await buzon.RegistrarPendienteAsync(d.Email, doc.RazonSocial ?? "");
                        }

                        // Runs for every extra recipient whether or not dispatch succeeded. Any
                        // exception from the three mailbox calls is logged and swallowed, and the
                        // email below is still sent.
                        await buzon.ProcesarYNotificarAsync(
                            emailDestino: d.Email,
                            nombreDestino: nombreDestino,
                            accesoUrl: accesoUrl,
                            password2fa: password2fa,
                            usuarioAccion: usuarioEnvio);
                    }
                    catch (Exception exBuzon)
                    {
                        Debug.WriteLine($"[EnviarEmail][Buzon] Error dest {d.Email}: {exBuzon.Message}");
                    }

                    // Recipients already in the mailbox get the access body and subject. New ones
                    // get the pre-rendered template and the "requested" subject.
                    var cuerpo = yaEnBuzon
                        ? ArmarCuerpoAccesoCotizacion(d.Nombre, nombreCliente, doc.EmailDestino, usuarioEnvio)
                        : ArmarCuerpoPlantillaCotiza(plantillaAdicional, d.Nombre, nombreCliente);
                    var ok = await emailService.SendEmailAsync(destFinal,
                        yaEnBuzon ? $"Acceso a cotización · {nombreCliente}"
                                  : $"Cotización solicitada · {nombreCliente}",
                        cuerpo);
                    if (ok) enviosAdicionales++;
                }
            }

            // O/C: buzón, comparativo y tarea = nombre en documento + correo principal (cuerpo); solo Cc/Para viajan aparte.
            try
            {
                // A failure to record the send is only logged, and the response still reports
                // success because the client email has already gone out.
                await PersistirEnvioClienteEnMailQueueAsync(cx, docId, emailCliente, doc.RazonSocial, usuarioEnvio);
            }
            catch (Exception exPersist)
            {
                Debug.WriteLine($"[EnviarEmail][ReplicaEnvioDoc] Error al persistir: {exPersist.Message}");
            }

            // The angle brackets are written as HTML entities, so the client address shows
            // literally when the message is rendered as HTML.
            var resumenEnvio = $"a {nombreCliente} &lt;{emailCliente}&gt;";
            if (enviosAdicionales > 0) resumenEnvio += $" y {enviosAdicionales} interesado(s)";
            return Ok(new { ok = true, mensaje = $"Email enviado {resumenEnvio}" });
        }
    }
}
