/*
 * Queues a customer email when a ticket gets its resolution message. The renderer's send switch is
 * checked first, before any database work. One query loads the message together with the ticket
 * and the contact. Internal messages and tickets with no recipient address are skipped quietly.
 * The body comes from the template, or from built-in HTML when the render returns nothing. Errors
 * are logged and never reach the caller.
 */
using Dapper;
using System.Data;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

/// <summary>
/// Encola la notificación al cliente final cuando el ticket se resuelve.
/// El cuerpo se renderiza con la plantilla de helpdesk; si la plantilla no
/// devuelve nada, se arma un HTML básico. Aquí solo encolamos.
/// </summary>
public partial class HelpDeskMailService : IHelpDeskMailService
{
    /// <inheritdoc />
    public async Task NotificarTicketResueltoAsync(int idTicket, int idMensaje)
    {
        // Tomamos el switch desde el TemplateRenderer.
        if (!await _renderer.DebeEnviarAsync("HelpDeskTicketCreado.cshtml")) return;

        // Everything from opening the connection to queuing the email runs inside this try, so any
        // exception ends in the log call below.
        try
        {
            using IDbConnection conn = _db.OpenConnection();

            // A row comes back only when the message belongs to this ticket, has TipoMensaje 4 and
            // Status 1. Because the contact is a LEFT JOIN, a missing or inactive contact still
            // returns the row, with a null email and name.
            dynamic? msg = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT TOP 1
                    m.EsInterno,
                    t.CorreoContacto,
                    c.Correo   AS CorreoCliente,
                    c.Nombre   AS ClienteNombre,
                    t.Titulo,
                    m.Texto    AS Mensaje
                FROM Tickets_TicketMensaje m
                INNER JOIN Tickets_Tickets t
                    ON t.IdTicket = m.IdTicket
                LEFT JOIN Contactos c
                    ON c.IdContacto = t.IdContacto
                    AND c.[Status] = 1
                WHERE m.IdTicket = @t AND m.IdMensaje = @mid
                  AND m.TipoMensaje = 4 AND m.[Status] = 1;",
                new { t = idTicket, mid = idMensaje });

            // If no row matches, or the message is internal, nothing is queued.
            if (msg == null || (bool)msg.EsInterno) return;

            string correoContacto = ((string?)msg.CorreoContacto ?? "").Trim();
            string correoCliente  = ((string?)msg.CorreoCliente  ?? "").Trim();
            // The ticket's own contact email wins over the client's. For example, a CorreoContacto
            // of "  " trims to empty, so the client's address is used.
            string destino        = !string.IsNullOrEmpty(correoContacto) ? correoContacto : correoCliente;

            if (string.IsNullOrEmpty(destino))
                return;

            // The name and title are HTML-encoded. For ticket 42, folio is "TK-42".
            var modelo = new
            {
                numero         = idTicket,
                folio          = $"TK-{idTicket}",
                cliente_nombre = HtmlEncode((string?)msg.ClienteNombre),
                titulo         = HtmlEncode((string?)msg.Titulo),
                mensaje        = MensajeParaCorreo((string?)msg.Mensaje),
            };

            var render = await _renderer.RenderAsync("HelpDeskTicketCreado.cshtml", modelo);

            string asunto;
            string cuerpoHtml;
            // Item1 of the rendered tuple is the subject and Item2 is the body.
            if (render.HasValue)
            {
                asunto     = render.Value.Item1;
                cuerpoHtml = render.Value.Item2;
            }
            else
            {
                // The fallback encodes values the same way as the template model.
                cuerpoHtml = $"<p>Hola {HtmlEncode((string?)msg.ClienteNombre)},</p><p>La solución del ticket #{idTicket} «{HtmlEncode((string?)msg.Titulo)}» está disponible.</p>"
                           + $"<div>{MensajeParaCorreo((string?)msg.Mensaje)}</div>"
                           + "<p>Ingrese a la plataforma para ver los detalles.</p>";
                asunto = $"Manufactura | Ticket Nro. {idTicket} resuelto";
            }

            // The plain-text body is fixed.
            await _outbox.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = destino,
                Asunto       = asunto,
                CuerpoHtml   = cuerpoHtml,
                CuerpoTexto  = $"Ticket {idTicket} resuelto. Ingrese a la plataforma.",
                IdTicket     = idTicket,
            }, "HelpDesk-NotificarResuelto");
        }
        catch (Exception ex)
        {
            // The ticket id is logged, and the method still returns normally.
            _log.LogError(ex, "Error al encolar notificación HelpDesk Resuelto para ticket #{IdTicket}", idTicket);
        }
    }
}
