/*
 * Queues a ticket e-mail to the client and sends an in-app notice about the ticket to a set of
 * internal users. The client path checks the template's send switch, reads the ticket, picks a
 * recipient, renders the template or falls back to fixed text, then adds a footer and queues the
 * message. Both methods swallow every exception and only log a warning.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

public partial class HelpDeskMailService : IHelpDeskMailService
{
    public async Task NotificarClienteTicketAsync(int idTicket)
    {
        try
        {
            // The send switch is checked before opening a connection, so a disabled template costs
            // no query.
            if (!await _mailService.DebeEnviarAsync("[clave de plantilla]", null))
                return;

            using var cn = _dbManager.OpenConnection();
            var fila = await cn.QueryFirstOrDefaultAsync<dynamic>("[consulta del ticket]", new { id = idTicket });
            if (fila == null)
                return;

            // Null addresses become empty strings. A contact address that is only spaces counts as
            // absent, so the client address is used instead.
            var correoContacto = ((string)fila.correo_contacto ?? "").Trim();
            var correoCliente = ((string)fila.correo_cliente ?? "").Trim();
            var destinatario = !string.IsNullOrWhiteSpace(correoContacto) ? correoContacto : correoCliente;
            if (string.IsNullOrWhiteSpace(destinatario))
                return;

            // Text fields are HTML-escaped before they reach the template.
            var modelo = new
            {
                cliente_nombre = EscaparHtml((string)fila.cliente_nombre),
                titulo = EscaparHtml((string)fila.titulo),
                folio = $"[prefijo de folio]{idTicket}",
                numero = idTicket,
                agente = EscaparHtml((string)fila.agente)
            };

            var render = await _mailService.RenderAsync("[clave de plantilla]", modelo, null);
            // A null render result means both subject and body fall back to the fixed texts, with
            // the escaped name and title inserted into the body.
            var asunto = render?.Item1 ?? $"[asunto por defecto]{idTicket}[asunto por defecto]";
            var cuerpo = render?.Item2 ?? string.Concat(new[]
            {
                "[cuerpo por defecto]",
                EscaparHtml((string)fila.cliente_nombre),
                "[cuerpo por defecto]",
                $"[cuerpo por defecto]{idTicket}[cuerpo por defecto]{EscaparHtml((string)fila.titulo)}[cuerpo por defecto]",
                "[cuerpo por defecto]"
            });

            var pie = await ObtenerPieCorreoAsync(idTicket);
            // The footer is appended to whichever body was chosen, template or fixed.
            cuerpo = cuerpo + PieCorreoHtml(pie);

            await _outboxService.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = destinatario,
                Asunto = asunto,
                CuerpoHtml = cuerpo,
                CuerpoTexto = $"[texto plano]{idTicket}[texto plano]",
                IdTicket = idTicket
            }, "[origen]");
        }
        catch (Exception ex)
        {
            // Logging instead of rethrowing keeps a mail failure from breaking the caller's ticket
            // operation.
            _logger.LogWarning(ex, "[error al notificar al cliente] {IdTicket}", idTicket);
        }
    }

    public async Task NotificarAgentesTicketAsync(int idTicket)
    {
        try
        {
            // A missing notifications service or a disabled setting skips all lookups.
            if (_notificacionesService == null || !await DebeNotificarAgentesAsync())
                return;

            var destinatarios = await ObtenerDestinatariosAgentesAsync();
            if (destinatarios.Count == 0)
                return;

            var ticket = await ObtenerResumenTicketAsync(idTicket);
            if (!ticket.HasValue)
                return;

            // Item2 and Item3 get a separator only when they are not blank. A blank Item3 is
            // replaced by a fixed text, but a blank Item2 adds nothing.
            var mensaje = string.Concat(
                ticket.Value.Item4,
                string.IsNullOrWhiteSpace(ticket.Value.Item2) ? "" : "[separador]" + ticket.Value.Item2,
                string.IsNullOrWhiteSpace(ticket.Value.Item3) ? "[sin valor]" : "[separador]" + ticket.Value.Item3);

            await _notificacionesService.EnviarAVariosAsync(
                destinatarios,
                "[tipo de notificación]",
                $"[título]{idTicket}[título]{ticket.Value.Item1}",
                mensaje,
                $"[enlace al ticket]{idTicket}",
                "[icono]",
                "[categoría]",
                idTicket);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[error al notificar a los agentes] {IdTicket}", idTicket);
        }
    }
}
