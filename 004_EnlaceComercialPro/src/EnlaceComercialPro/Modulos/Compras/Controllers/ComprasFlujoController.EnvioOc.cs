/*
 * Emails a purchase order to its supplier, reports whether a reply link was sent, and serves the
 * order's PDF. EnviarOcPorCorreo builds the document with IOrdenCompraPdfService, checks the
 * recipient and CC with CorreoValido, picks a sending account, seals a reply link with
 * SellarOcEnlaceAsync, and sends through SmtpEmailService. If the send fails, the link is revoked
 * before the error path runs. If it succeeds, the send is recorded on the order, a courtesy copy
 * goes to the CC, and the outcome is logged and written to the bitácora. ObtenerEstadoOcEnviado
 * returns tracking fields of the active link, and ObtenerPdfOc falls back to HTML when no PDF was
 * produced.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Dapper;
using System.Security.Claims;
using System.Security.Cryptography;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    // ══════════════════════════════════════════════════════════════════════
    //  ComprasFlujoController — /api/compras-flujo/*
    // ══════════════════════════════════════════════════════════════════════
    public partial class ComprasFlujoController : ControllerBase
    {
        /// <summary>
        /// Genera el PDF de una OC en servidor y lo envía al proveedor por correo
        /// junto con un enlace seguro para responder. El PDF se adjunta solo si hay
        /// una cuenta de correo activa o el SMTP del sistema está configurado.
        ///
        /// Body JSON: { "para": "proveedor@example.com", "cc": "comprador@example.com",
        ///              "accountId": 2, "mensaje": "texto opcional" }
        /// </summary>
        [HttpPost("oc/{ocId:long}/enviar")]
        public async Task<IActionResult> EnviarOcPorCorreo(
            long ocId,
            [FromBody] OcEnviarReq? req,
            [FromServices] IOrdenCompraPdfService svc,
            [FromServices] EnlaceComercialPro.Services.SmtpEmailService email,
            [FromServices] IConfiguration cfg)
        {
            // A missing body becomes an empty request, so the fallbacks below apply to every
            // field.
            req ??= new OcEnviarReq();
            try
            {
                // 1) Generar el PDF en servidor.
                var doc = await svc.GenerarAsync(ocId);
                // A missing order returns 404 before any address is checked.
                if (doc is null)
                    return NotFound(new { ok = false, error = "OC no encontrada" });

                // 2) Destinatario. Si viene vacío, el del catálogo de proveedores: el
                // correo del PROVEEDOR que se captura en ProveedorServicio (EmailProveedor).
                // Si aún no lo tiene, cae al correo de contacto.  El CC es "quién cotizó".
                var para = (req.Para ?? "").Trim();
                // The catalog is used only when Para is blank. For example, with Para "" and a
                // blank EmailProveedor, the mail goes to EmailContacto.
                if (para.Length == 0)
                    para = !string.IsNullOrWhiteSpace(doc.EmailProveedor) ? doc.EmailProveedor
                         : doc.EmailContacto;   // correo de contacto del proveedor
                if (string.IsNullOrWhiteSpace(para))
                    return BadRequest(new { ok = false, error = "No hay correo del proveedor capturado" });
                if (!CorreoValido(para))
                    return BadRequest(new { ok = false, error = "Correo del proveedor no válido" });

                var cc = (req.Cc ?? "").Trim();
                // A blank CC is allowed; only a non-empty one is validated.
                if (cc.Length > 0 && !CorreoValido(cc))
                    return BadRequest(new { ok = false, error = "CC no válido" });

                // Mensaje opcional capturado en el modal; con límite de cortesía para
                // que el correo no se vuelva de tamaño desproporcionado en el POST.
                var mensaje = (req.Mensaje ?? "").Trim();
                // A message longer than 8000 characters is cut to its first 8000 rather than
                // rejected.
                if (mensaje.Length > 8000) mensaje = mensaje[..8000];

                // The actor must resolve before a link is sealed, because the link and the sent
                // record are tied to it.
                var actor = ResolverActorOc(HttpContext);
                if (string.IsNullOrWhiteSpace(actor))
                    return BadRequest(new { ok = false, error = "No se pudo identificar al usuario que autoriza la orden de compra" });

                var cs = cfg.GetConnectionString("DefaultConnection") ?? "";

                // 3) Cuenta de envío: la elegida si está activa; si no, la primera
                // cuenta activa; sin cuentas, el SMTP del sistema.
                var cuentaId = req.AccountId;
                // Only active accounts count. A requested id is kept only if it is positive and
                // active; otherwise the first active account is used, or 0 when there is none. For
                // example, an inactive AccountId 5 with active accounts 2 and 3 becomes 2.
                var cuentas = (await email.GetAccountsAsync(null)).Where(a => a.IsActive).ToList();
                if (cuentaId <= 0 || !cuentas.Any(a => a.AccountId == cuentaId))
                    cuentaId = cuentas.FirstOrDefault()?.AccountId ?? 0;

                // The PDF is attached only when a PDF exists and either an account or the system
                // SMTP is available.
                var adjuntaPdf = (cuentaId > 0 || SistemaSmtpConfigurado(cfg)) && doc.Pdf is not null;
                // The request is refused only when there is no account, SistemaSmtpConfigurado is
                // false and Smtp:Host is blank. With only a host set, the send goes ahead without
                // the PDF.
                if (cuentaId <= 0 && !SistemaSmtpConfigurado(cfg) && string.IsNullOrWhiteSpace(cfg["Smtp:Host"]))
                    return BadRequest(new { ok = false, error = "No hay cuenta de correo activa ni SMTP del sistema configurado" });

                // The link is sealed before sending because its token is part of the URL. This
                // creates state that the failure path below has to undo.
                var enlace = await SellarOcEnlaceAsync(cs, actor, ocId, doc.Folio, doc.ProveedorRfc, para,
                    User?.Identity?.Name);
                var urlOc = HttpUtilsFlujoComprasController.Base(Request, cfg).TrimEnd('/')
                    + "/compras/verocnuevo.html?vt=" + enlace;

                // Every interpolated text, including the optional message and the URL, is
                // HTML-encoded. Total is formatted with two decimals.
                var cuerpoHtml =
                    $"<div><h3>Orden de Compra {WebUtility.HtmlEncode(doc.Folio)} - {WebUtility.HtmlEncode(doc.Proveedor)}</h3>" +
                    $"<p>Hola, le enviamos la orden de compra folio {WebUtility.HtmlEncode(doc.Folio)} por {doc.Total:N2} {WebUtility.HtmlEncode(doc.Moneda)}.</p>" +
                    $"{(mensaje.Length > 0 ? "<p>" + WebUtility.HtmlEncode(mensaje) + "</p>" : "")}" +
                    $"<p>Su enlace seguro para responder confirmacion o motivo de no surtido:<br><a href=\"{WebUtility.HtmlEncode(urlOc)}\">{WebUtility.HtmlEncode(urlOc)}</a></p>" +
                    $"<p>Vigencia: 7 dias.{(adjuntaPdf ? " Se adjunta el PDF de la orden de compra." : "")}</p></div>";

                // The attachment list is null, not empty, when the PDF is not attached.
                var pdfAjuntos = !adjuntaPdf ? null : new List<(byte[] Bytes, string FileName, string ContentType)>
                {
                    (doc.Pdf, doc.NombreArchivo, "application/pdf")
                };

                var asunto = "Orden de Compra enviada - " + doc.Folio;
                var cuerpoText = "Orden de compra folio " + doc.Folio + ". Enlace para responder: " + urlOc;

                // An account id of 0 is passed on as null.
                int? accountId = cuentaId > 0 ? cuentaId : null;
                var ok2 = false;
                try
                {
                    ok2 = await email.EnviarConCuentaOSistemaAsync(
                        accountId, para, asunto, cuerpoHtml, cuerpoText, pdfAjuntos);
                }
                finally
                {
                    // ok2 is still false both when the send returns false and when it throws, so
                    // in either case the sealed link is revoked. Any error while revoking is
                    // ignored.
                    if (!ok2)
                    {
                        try { await HttpUtilsFlujoComprasController.RevocarOcEnlaceAsync(cs, enlace); } catch { }
                    }
                }

                // A false result is turned into an exception so it reaches the outer catch, which
                // returns 500 and records a failed bitácora entry.
                if (!ok2)
                    throw new InvalidOperationException("SMTP no envio el PDF de la orden de compra.");

                // 4) Marcar que se envió (destino + metadatos) en OrdenCompra.
                await HttpUtilsFlujoComprasController.RegistrarEnviadaOcAsync(cs, actor, ocId, enlace);

                // Copia de cortesía al que cotizó.
                if (cc.Length > 0 && !cc.Equals(para, StringComparison.OrdinalIgnoreCase))
                {
                    // The copy goes out only when the CC differs from Para, ignoring case. Its
                    // result is not checked, so a failed copy does not change the success
                    // response.
                    await email.EnviarConCuentaOSistemaAsync(accountId, cc, asunto, cuerpoHtml, "Copia: " + cuerpoText, pdfAjuntos);
                }

                _logger.LogInformation("{Usuario} envio la OC {Id} ({Folio}) por correo. Para: {Para} · CC: {CC} · desde cuenta {CuentaId} · pdfAdjunto={Pdf}",
                    User?.Identity?.Name ?? "?", ocId, doc.Folio, para, cc, cuentaId, adjuntaPdf);

                // The note records whether the PDF was attached or the mail went without it.
                await RegistrarBitacoraAsync("OC_ENVIADA", ocId, ocId, doc.Total, true,
                    $"Para: {para}" + (cc.Length > 0 ? $" [CC {cc}]" : "") +
                    (adjuntaPdf ? " [PDF ADJUNTO]" : " [RESPALDO HTML]"));

                return Ok(new
                {
                    ok         = true,
                    para       = para,
                    cc         = cc,
                    folio      = doc.Folio,
                    adjuntaPdf = adjuntaPdf,
                    mensaje    = $"OC {doc.Folio} enviada a {para}" + (adjuntaPdf ? " (PDF adjunto)" : " (documento adjunto como respaldo)")
                });
            }
            catch (Exception ex)
            {
                // The exception is logged, the failure entry is attempted with its own errors
                // ignored, and the client gets a generic 500 without exception text.
                _logger.LogError(ex, "EnviarOcPorCorreo fallo ocId={Id}", ocId);
                try { await RegistrarBitacoraAsync("OC_ENVIADA", ocId, ocId, null, false, "ERROR"); } catch { }
                return StatusCode(500, new { ok = false, error = "Error al enviar orden de compra" });
            }
        }

        /// <summary>Estado del enlace enviado de una OC.
        /// No expone el link/token del proveedor: solo que SÍ se envió, cuántas veces
        /// han vuelto a revisarla y si ya dio respuesta.</summary>
        [HttpGet("oc/{ocId:long}/seguimiento")]
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ComprasFlujo.*")]
        public async Task<IActionResult> ObtenerEstadoOcEnviado(long ocId, [FromServices] IConfiguration cfg)
        {
            var actor = ResolverActorOc(HttpContext);
            // Without an actor, the response is 200 with enviado false rather than an error.
            if (string.IsNullOrWhiteSpace(actor)) return Ok(new { ok = true, enviado = false });

            var link = await HttpUtilsFlujoComprasController.ObtenerOcEnlaceActivoAsync(
                cfg.GetConnectionString("DefaultConnection") ?? "", actor, ocId);
            // When there is no active link, the order is reported as not sent.
            if (link is null) return Ok(new { ok = true, enviado = false });

            // vencido is computed here by comparing Expira with UtcNow; it is not read from
            // storage.
            return Ok(new
            {
                ok = true,
                enviado = true,
                link.Destinatario,
                link.Creado,
                link.CreadoPor,
                link.Expira,
                vencido = link.Expira < DateTime.UtcNow,
                link.Revocado,
                link.Vistas,
                link.PrimeraVista,
                link.UltimaVista,
                link.Respuesta,
                link.RespuestaNombre,
                link.RespuestaMotivo,
                link.RespuestaFecha
            });
        }

        /// <summary>Genera y descarga el PDF de la OC.</summary>
        [HttpGet("oc/{ocId:long}/pdf")]
        public async Task<IActionResult> ObtenerPdfOc(
            long ocId,
            [FromServices] IOrdenCompraPdfService svc,
            [FromQuery] bool descargar = false)
        {
            try
            {
                var doc = await svc.GenerarAsync(ocId);
                if (doc is null)
                    return NotFound(new { ok = false, error = "OC no encontrada" });

                // When generation produced no PDF, the HTML version is returned as text/html.
                if (doc.Pdf is null)
                    return Content(doc.Html, "text/html; charset=utf-8");

                // With descargar set, the file is sent as a download with its name. Otherwise the
                // header below asks the browser to show it inline.
                if (descargar)
                    return File(doc.Pdf, "application/pdf", doc.NombreArchivo);

                Response.Headers["Content-Disposition"] = $"inline; filename=\"{doc.NombreArchivo}\"";
                return File(doc.Pdf, "application/pdf");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error obteniendo PDF para OC {OcId}", ocId);
                return StatusCode(500, new { ok = false, error = "Error al generar PDF" });
            }
        }
    }
}
