/*
 * Emails the customer a confirmation when a help-desk ticket is created, but only if the creation
 * notice is enabled. NotificarCreacionAsync reads the ticket and its customer, picks a recipient,
 * fills a stored template or falls back to built-in HTML, and queues the message in the outbox
 * instead of sending it. EnviarDirectoAsync sends through the mail service at once and only logs
 * the outcome. Failures inside either try block are logged, not thrown.
 */
using System;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Services.Crm;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones
{
    public partial class HelpDeskMailService : IHelpDeskMailService
    {
        public async Task NotificarCreacionAsync(int idTicket)
        {
            // The enabled check runs before the try, so an exception from it reaches the caller,
            // unlike the failures below.
            if (!await _templatesRepo.DebeEnviarAsync(KeyNotificarCreacion, null)) return;
            try
            {
                using var conn = _conectorLocal.OpenConnection();
                // Rows flagged with mca = 1 are excluded for both ticket and customer; the LEFT
                // JOIN keeps a ticket whose customer is missing or flagged, leaving email_cliente
                // and cliente_nombre null.
                var ticket = await conn.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT t.id_ticket, t.asunto, t.email_contacto, c.email AS email_cliente, c.nombre AS cliente_nombre FROM dbo.t_ticket t LEFT JOIN dbo.c_cliente c ON c.id_cliente = t.id_cliente AND (c.mca IS NULL OR c.mca <> 1) WHERE t.id_ticket = @id AND (t.mca IS NULL OR t.mca <> 1)",
                    new { id = idTicket });
                // An unknown or flagged ticket sends nothing.
                if (ticket == null) return;

                string emailContacto = ((string?)ticket.email_contacto ?? "").Trim();
                string emailCliente = ((string?)ticket.email_cliente ?? "").Trim();
                // The contact address wins when it has any non-space text; for example, contact "
                // " and customer "a@b" gives "a@b". If both are blank, nothing is queued.
                string email = !string.IsNullOrWhiteSpace(emailContacto) ? emailContacto : emailCliente;
                if (string.IsNullOrWhiteSpace(email)) return;

                // The name and subject are HTML-escaped before they become template variables;
                // folio is built from the id alone.
                var vars = new
                {
                    cliente_nombre = EscapeHtml((string?)ticket.cliente_nombre),
                    titulo = EscapeHtml((string?)ticket.asunto),
                    folio = $"Creación ticket #{idTicket}."
                };

                var render = await _templatesRepo.RenderAsync(KeyNotificarCreacion, vars, null);
                // When RenderAsync returns null, subject and body both fall back to built-in text,
                // while the plain-text body is always the fixed line below.
                var asunto = render?.Item1 ?? $"Ticket #{idTicket}";
                var html = render?.Item2 ?? string.Concat(
                    "<p>Hola ",
                    EscapeHtml((string?)ticket.cliente_nombre),
                    ",</p><p>",
                    $"Hemos registrado tu ticket #{idTicket}",
                    ": <strong>",
                    EscapeHtml((string?)ticket.asunto),
                    "</strong>.</p>");

                var peticion = new EncolarEmailRequest
                {
                    Destinatario = email,
                    Asunto = asunto,
                    CuerpoHtml = html,
                    CuerpoTexto = $"Ticket #{idTicket} registrado.",
                    IdTicket = idTicket
                };

                // This only queues the message; nothing is delivered here.
                await _outbox.EncolarEmailAsync(peticion, "HelpDeskService");
            }
            catch (Exception error)
            {
                _loggerLocal.LogError(error, "[HelpDeskMailService] NotificarCreacionAsync error en ticket {Id}", idTicket);
            }
        }

        private async Task EnviarDirectoAsync(int idTicket, string email, string asunto, string html)
        {
            // Without a mail service the message is only logged and then dropped.
            if (_mailService == null)
            {
                _loggerLocal.LogInformation("[HelpDeskMailService] Servicio de correo no disponible. Ticket {Id}, destinatario {Dest}.", idTicket, email);
                return;
            }

            try
            {
                var enviado = await _mailService.EnviarConCuentaOSistemaAsync(
                    idCliente: null,
                    destinatario: email,
                    asunto: asunto,
                    cuerpoHtml: html);

                // A false result is logged at information level and not retried.
                if (!enviado)
                {
                    _loggerLocal.LogInformation("[HelpDeskMailService] No se pudo enviar el correo del ticket {Id}", idTicket);
                    return;
                }

                _loggerLocal.LogInformation("[HelpDeskMailService] Correo de ticket {Id} enviado a {Dest}", idTicket, email);
            }
            catch (Exception error)
            {
                _loggerLocal.LogError(error, "[HelpDeskMailService] Error enviando correo del ticket {Id}", idTicket);
            }
        }
    }
}
