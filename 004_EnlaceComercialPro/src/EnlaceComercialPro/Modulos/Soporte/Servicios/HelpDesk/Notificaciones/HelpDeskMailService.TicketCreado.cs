/*
 * Sends the confirmation email for a newly created help-desk ticket. It first asks the template
 * service whether the "helpdesk_ticket_creado" notice should go out, then reads the ticket, client
 * and agent in one query. It picks a recipient and renders the template with a model, falling back
 * to fixed subject and body text. The footer is appended, and the message is queued in the outbox
 * rather than sent directly.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System;
using System.Data;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones
{
    public partial class HelpDeskMailService : IHelpDeskMailService
    {
        public async Task NotificarTicketCreadoAsync(int idTicket)
        {
            const string plantilla = "helpdesk_ticket_creado";

            // This check sits outside the try, so an exception here reaches the caller instead of
            // being logged.
            if (!await _plantillas.DebeEnviarAsync(plantilla, null))
                return;

            try
            {
                using IDbConnection db = _connectionFactory.OpenConnection();

                dynamic ticket = await db.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT t.email_contacto, c.email AS email_cliente, c.nombre AS cliente_nombre, t.titulo, u.nombre AS agente " +
                    "FROM HelpDeskTickets t " +
                    "LEFT JOIN Clientes c ON c.id = t.id_cliente " +
                    "LEFT JOIN Usuarios u ON u.id = t.id_agente " +
                    "WHERE t.id = @id",
                    new { id = idTicket });

                // An unknown ticket id ends the method silently.
                if (ticket == null)
                    return;

                string emailContacto = ((string)ticket.email_contacto ?? "").Trim();
                string emailCliente = ((string)ticket.email_cliente ?? "").Trim();
                string destinatario = !string.IsNullOrWhiteSpace(emailContacto) ? emailContacto : emailCliente;
                if (string.IsNullOrWhiteSpace(destinatario))
                    return;

                // The template model carries both folio and numero. For ticket 42 these are
                // "HD-42" and 42.
                var modelo = new
                {
                    cliente_nombre = Html((string)ticket.cliente_nombre),
                    titulo = Html((string)ticket.titulo),
                    folio = $"HD-{idTicket}",
                    numero = idTicket,
                    agente = Html((string)ticket.agente)
                };

                var render = await _plantillas.RenderAsync(plantilla, modelo, null);

                // A null render, or a null item inside it, falls back to the default subject and
                // body separately.
                string asunto = render?.Item1 ?? $"Ticket #{idTicket} registrado";

                string cuerpo = render?.Item2 ?? string.Concat(new[]
                {
                    "<p>Hola ",
                    Html((string)ticket.cliente_nombre),
                    ",</p>",
                    $"<p>Hemos registrado su ticket #{idTicket}: <strong>{Html((string)ticket.titulo)}</strong></p>",
                    !string.IsNullOrWhiteSpace((string)ticket.agente)
                        ? "<p>Agente asignado: " + Html((string)ticket.agente) + "</p>"
                        : "<p>En breve un agente atenderá su solicitud.</p>",
                    "<p>Gracias por contactarnos.</p>"
                });

                // The footer is added to both template and default bodies.
                string pie = await ObtenerPieHtmlAsync(idTicket);
                cuerpo = cuerpo + BloquePie(pie);

                await _outbox.EncolarEmailAsync(new EncolarEmailRequest
                {
                    Destinatario = destinatario,
                    Asunto = asunto,
                    CuerpoHtml = cuerpo,
                    CuerpoTexto = $"Hemos registrado su ticket #{idTicket}. Gracias por contactarnos.",
                    IdTicket = idTicket
                }, "helpdesk");
            }
            catch (Exception ex)
            {
                // Exceptions are swallowed after logging, so the caller never learns the email
                // failed.
                _logger.LogError(ex, "Error al notificar la creación del ticket {IdTicket}", idTicket);
            }
        }
    }
}
