/*
 * Builds an HTML summary of a closed help-desk ticket, e-mails it to one address, and then logs
 * the sending as an internal message on that ticket. EnviarAsync reads the ticket row and checks
 * its state and the recipient. It then loads the messages and attachments and turns them into HTML
 * fragments. The same fragments feed both an anonymous template model and a built-in fallback
 * layout. The template service is tried first under a fixed key, and the defaults are used when it
 * yields nothing. Failures come back as (false, message) tuples rather than exceptions.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Logging;
using System;
using System.Linq;
using System.Net.Mail;
using System.Text;
using System.Threading.Tasks;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Resumen
{
    /// <summary>
    /// Holds no per-call state in its fields; each call opens and disposes its own database
    /// connection.
    /// </summary>
    public class HelpDeskResumenService : IHelpDeskResumenService
    {
        private readonly ICrmDbContext _db;
        private readonly SmtpEmailService _smtp;
        private readonly IAdjuntosService _adjuntos;
        private readonly IHelpDeskRepository _repo;
        private readonly IPlantillaCorreoService _plantillas;
        private readonly ILogger<HelpDeskResumenService> _logger;

        public HelpDeskResumenService(ICrmDbContext db, SmtpEmailService smtp, IAdjuntosService adjuntos, IHelpDeskRepository repo, IPlantillaCorreoService plantillas, ILogger<HelpDeskResumenService> logger)
        {
            _db = db;
            _smtp = smtp;
            _adjuntos = adjuntos;
            _repo = repo;
            _plantillas = plantillas;
            _logger = logger;
        }

        /// <summary>
        /// Returns (true, null) on success, and false with a Spanish message otherwise. With
        /// destinoLibre false, the recipient must equal the ticket's stored Email, compared
        /// case-insensitively after trimming. With true, any well-formed address is accepted.
        /// usuario is passed on to the repository when the sending is recorded.
        /// </summary>
        public async Task<(bool ok, string mensaje)> EnviarAsync(
            int idTicket,
            EnviarResumenReq req,
            string usuario,
            bool destinoLibre = false)
        {
            using var conn = _db.OpenConnection();

            var t = await conn.QueryFirstOrDefaultAsync<dynamic>(
              "SELECT * FROM dbo.HD_Ticket WHERE ID_Ticket=@id", new { id = idTicket });
            if (t == null) return (false, "No existe el ticket.");
            // Casting Estado to string means a null state fails the comparison and is reported as
            // not closed.
            if (!string.Equals((string)t.Estado, "Cerrado", StringComparison.OrdinalIgnoreCase)) return (false, "El ticket no está cerrado.");

            // An explicit Destinatario takes priority and is trimmed. Otherwise the ticket's Email
            // is used, with null turned into an empty string so the next check rejects it.
            var destinoStr = string.IsNullOrWhiteSpace(req.Destinatario)
                ? ((string?)t.Email ?? "")
                : req.Destinatario.Trim();
            if (string.IsNullOrWhiteSpace(destinoStr))
                return (false, "El ticket no tiene correo de destino.");
            if (!MailAddress.TryCreate(destinoStr, out var direccion) ||
                !string.Equals(direccion.Address, destinoStr, StringComparison.OrdinalIgnoreCase))
                return (false, "El destinatario no es un correo válido.");

            if (!destinoLibre)
            {
                if (!string.Equals(destinoStr, ((string?)t.Email ?? "").Trim(), StringComparison.OrdinalIgnoreCase))
                    return (false, "El destinatario no coincide con el correo registrado del ticket.");
            }

            // Internal notes are included only when they are requested and the recipient equals
            // the stored Email. A free recipient therefore never receives them.
            var incluirInternas = req.IncluirNotasInternas
                && string.Equals(destinoStr, (string?)t.Email, StringComparison.OrdinalIgnoreCase);

            // Mensajes: públicos siempre; internos solo si se incluyen.
            var mensajes = (await conn.QueryAsync<dynamic>(
                "SELECT Cuerpo,Interno,Autor,FechaCreacion FROM dbo.HD_Mensaje " +
                "WHERE ID_Ticket=@id AND (Interno=0 OR @incluirInternas=1) ORDER BY FechaCreacion",
                new { id = idTicket, incluirInternas = incluirInternas ? 1 : 0 })).ToList();

            var adj = await _adjuntos.ListarPorTicketAsync(idTicket);
            // The text is HTML-encoded before newlines become <br/>, so line breaks survive as
            // markup while the user's text cannot add tags. Blank input yields an empty string.
            string? mensajeAdicionalHtml = string.IsNullOrWhiteSpace(req.MensajeAdicional)
                ? ""
                : $"<p style=\"margin:0 0 14px;\">{System.Net.WebUtility.HtmlEncode(req.MensajeAdicional).Replace("\n", "<br/>")}</p>";

            var historial = new StringBuilder("<div class=\"hist\">");
            foreach (var m in mensajes)
            {
                // Internal notes and public replies differ only in border colour and label. Author
                // and body are encoded, and dates use the dd/MM/yyyy HH:mm format.
                string da = (bool)m.Interno ? "#d97706" : "#0a4a7c";
                string etiqueta = (bool)m.Interno ? "Nota interna" : "Respuesta";
                historial.Append($"<div class=\"msg\" style=\"border-left-color:{da};\"><div class=\"msg-head\"><span class=\"msg-et\">{etiqueta}</span><span class=\"msg-autor\">{System.Net.WebUtility.HtmlEncode((string)m.Autor)}</span><span class=\"msg-fecha\">{((DateTime)m.FechaCreacion).ToString("dd/MM/yyyy HH:mm")}</span></div><div class=\"msg-body\">{System.Net.WebUtility.HtmlEncode((string)m.Cuerpo)}</div></div>");
            }
            // The wrapper div is always written, so a ticket with no messages still produces an
            // empty history block.
            string? historialHtml = historial.ToString();

            string? adjuntosHtml = "";
            // With no attachments the fragment stays an empty string, so neither layout shows an
            // attachments section.
            if (adj.Count > 0)
            {
                var ad = new StringBuilder("<div class=\"adjuntos\"><b>Archivos adjuntos:</b><ul>");
                foreach (var a in adj)
                    ad.Append($"<li>{System.Net.WebUtility.HtmlEncode(a.NombreOriginal)} ({a.TamanoBytes / 1024} KB)</li>");
                ad.Append("</ul></div>");
                adjuntosHtml = ad.ToString();
            }

            var fechasCreacion = ((DateTime)t.FechaCreacion).ToString("dd/MM/yyyy HH:mm");
            // The closing part is appended only when FechaCierre is not null, giving "creation
            // Cerrado: closing" with both dates in the same format.
            var fechasCierre = t.FechaCierre == null
                ? ""
                : " Cerrado: " + ((DateTime)t.FechaCierre).ToString("dd/MM/yyyy HH:mm");
            string? fechas = fechasCreacion + fechasCierre;

            // Key under which the template service looks up the summary template.
            const string tcTemplateKey = "SOPORTE_HELPDESK_RESUMEN_TICKET";

            // Ticket text fields are encoded here, and a null Empresa becomes an em dash.
            // mensaje_adicional, historial and adjuntos are already HTML fragments and go in
            // unchanged.
            var modelo = new
            {
                cliente_nombre = System.Net.WebUtility.HtmlEncode((string)t.Nombre),
                cliente_empresa = System.Net.WebUtility.HtmlEncode((string)(t.Empresa ?? "—")),
                folio = $"#{idTicket}",
                numero = idTicket,
                titulo = System.Net.WebUtility.HtmlEncode((string)t.Titulo),
                descripcion = System.Net.WebUtility.HtmlEncode((string)(t.Descripcion ?? "")),
                fechas,
                mensaje_adicional = mensajeAdicionalHtml,
                historial = historialHtml,
                adjuntos = adjuntosHtml
            };

            // Cuerpo de respaldo cuando no hay plantilla configurada.
            string legacyRespuestasHtml()
            {
                // Reuses the same captured fragments as the model, so both layouts carry the same
                // content. It runs only when the template yields no body.
                var r = new StringBuilder();
                r.Append("<div style=\"font-family:Segoe UI;\">");
                r.Append("<div style=\"color:#0a4a7c;font-weight:700;border-bottom:2px solid #0a4a7c;padding-bottom:6px;margin-bottom:10px;\">Ticket #").Append(idTicket).Append("</div>");
                r.Append("<p style=\"color:#555;margin:0 0 12px;\">")
                  .Append(System.Net.WebUtility.HtmlEncode((string)(t.Empresa ?? "—")))
                  .Append(" · ")
                  .Append(fechas)
                  .Append("</p>");
                r.Append(mensajeAdicionalHtml);
                r.Append("<div style=\"background:#fafafa;border-radius:8px;padding:12px 14px;margin:10px 0;\">");
                r.Append("<div style=\"font-weight:700;color:#0a4a7c;margin-bottom:6px;\">")
                  .Append(System.Net.WebUtility.HtmlEncode((string)t.Titulo))
                  .Append("</div>");
                r.Append("<p>")
                  .Append(System.Net.WebUtility.HtmlEncode((string)(t.Descripcion ?? "")))
                  .Append("</p>");
                r.Append(historialHtml);
                r.Append(adjuntosHtml);
                r.Append("</div>");
                r.Append("<p style=\"font-size:11px;color:#888;\">Resumen generado por la mesa de ayuda.</p>");
                r.Append("</div>");
                return r.ToString();
            }

            try
            {
                (string Asunto, string Cuerpo)? rendered = await _plantillas.RenderAsync(tcTemplateKey, modelo);

                // A null render result means no template was found. The subject then defaults to
                // "Ticket #id: title", with the title left unencoded.
                string? asunto = rendered?.Asunto ?? $"Ticket #{idTicket}: {(string)t.Titulo}";

                string? html = rendered?.Cuerpo ?? legacyRespuestasHtml();

                // The first active account is used. When none is active, a null id is passed and
                // EnviarConCuentaOSistemaAsync makes the choice.
                var cuenta = (await _smtp.GetAccountsAsync()).FirstOrDefault(a => a.IsActive);
                var ok = await _smtp.EnviarConCuentaOSistemaAsync(cuenta?.AccountId, destinoStr, asunto, html);
                if (!ok) return (false, "El correo no pudo enviarse. Revisa la configuración SMTP.");

                // Runs only after a successful send. It is stored as an internal message, so later
                // summaries show it only when internal notes are included.
                await _repo.AgregarMensajeAsync(idTicket,
                    new NuevoMensajeRequest { Cuerpo = $"Resumen enviado a {destinoStr}", Interno = true },
                    usuario, false);

                return (true, null);
            }
            catch (Exception ex)
            {
                // Covers the rendering, sending and recording steps. Exceptions from the earlier
                // database reads are not caught here and reach the caller.
                _logger?.LogError(ex, "Error al enviar resumen del ticket {idTicket}", idTicket);
                return (false, "Error inesperado al enviar el correo.");
            }
        }

        /// <summary>
        /// Encodes text for HTML, treating null as an empty string.
        /// </summary>
        internal static string Html(string s)
        {
            return System.Net.WebUtility.HtmlEncode(s ?? "");
        }
    }
}
