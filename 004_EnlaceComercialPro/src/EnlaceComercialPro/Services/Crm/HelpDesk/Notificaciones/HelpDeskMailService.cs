/*
 * Builds help-desk email notices for a ticket's linked prospect from CRM database rows, but only
 * logs them. The closing summary is rendered as HTML and written to the debug log, while the
 * new-message notice is only announced in an info log. Each public method opens its own connection
 * and stops silently when there is no row or no email address. Any exception becomes a warning, so
 * callers never see a failure.
 */
using System.Net;
using System.Text;
using Dapper;
using EnlaceComercialPro.Data.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Notificaciones;

public class HelpDeskMailService : IHelpDeskMailService
{
    private readonly ICrmDbContext _db;
    private readonly ILogger<HelpDeskMailService> _log;

    public HelpDeskMailService(ICrmDbContext db, ILogger<HelpDeskMailService> log)
    {
        _db = db;
        _log = log;
    }

    public async Task EnviarResumenCierreAsync(int idTicket)
    {
        try
        {
            using var conn = _db.OpenConnection();
            var ticket = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT t.IdTicket, t.Titulo, t.Estado, t.FechaCreacion, t.FechaCierre,
                           pr.Nombre AS Cliente, pr.Correo AS Email
                    FROM ECRMP_HelpDesk_Tickets t
                    LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = t.IdProspecto
                    WHERE t.IdTicket = @id", new { id = idTicket });
            // The LEFT JOIN gives a null Email when the ticket has no prospect. The string cast
            // accepts that null, and IsNullOrEmpty then ends the method with no output.
            if (ticket == null || string.IsNullOrEmpty((string)ticket.Email)) return;

            // Interno = 0 keeps internal notes out of the customer-facing history, and the oldest
            // messages are listed first.
            var mensajes = await conn.QueryAsync<dynamic>(@"
                    SELECT Remitente, Cuerpo, FechaCreacion
                    FROM ECRMP_HelpDesk_Mensajes
                    WHERE IdTicket = @id AND Interno = 0
                    ORDER BY FechaCreacion ASC", new { id = idTicket });

            var sb = new StringBuilder();
            sb.AppendLine($"<h2>Resumen del Ticket #{idTicket}</h2>");
            sb.AppendLine($"<p>Hola <b>{Html(ticket.Cliente)}</b>, tu ticket fue marcado como <b>{Html(ticket.Estado)}</b>.</p>");
            sb.AppendLine($"<p><b>Asunto:</b> {Html(ticket.Titulo)}</p>");
            sb.AppendLine("<h3>Historial de actividades</h3>");
            sb.AppendLine("<table style='width:100%;border-collapse:collapse'>");
            foreach (var m in mensajes)
            {
                // The timestamp is shown as day/month and 24-hour time, for example 05/03 14:30,
                // with no year.
                sb.AppendLine($"<tr><td><b>{Html(m.Remitente)}</b> · {m.FechaCreacion:dd/MM HH:mm}</td></tr>");
                sb.AppendLine($"<tr><td style='border-bottom:1px solid #e2e8f0;padding:6px'>{Html(m.Cuerpo)}</td></tr>");
            }
            sb.AppendLine("</table>");
            _log.LogInformation("[HelpDeskMail] Resumen cierre TK-{Id} listo para envío a {Email}",
                idTicket, (string)ticket.Email);
            _log.LogDebug("Cuerpo: {Html}", sb.ToString());
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Resumen cierre falló para TK-{Id}", idTicket);
        }
    }

    /// <summary>
    /// Turns any column value into encoded text, so a name like A&lt;B becomes A&amp;lt;B and a
    /// null value yields an empty string.
    /// </summary>
    private static string Html(object? valor) => WebUtility.HtmlEncode(Convert.ToString(valor) ?? string.Empty);

    public async Task EnviarNotificacionNuevoMensajeAsync(int idTicket, int idMensaje)
    {
        try
        {
            using var conn = _db.OpenConnection();
            // The lookup uses only the message id. idTicket serves only to label the log entries.
            var datos = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT m.Cuerpo, m.Remitente, m.Interno,
                           t.Titulo, pr.Nombre AS Cliente, pr.Correo AS Email
                    FROM ECRMP_HelpDesk_Mensajes m
                    INNER JOIN ECRMP_HelpDesk_Tickets t ON t.IdTicket = m.IdTicket
                    LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = t.IdProspecto
                    WHERE m.IdMensaje = @id", new { id = idMensaje });
            // Internal messages and prospects without an email address produce no notice.
            if (datos == null || (bool)datos.Interno || string.IsNullOrEmpty((string)datos.Email)) return;

            _log.LogInformation("[HelpDeskMail] Nuevo mensaje TK-{Id} listo para envío a {Email}",
                idTicket, (string)datos.Email);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Notif mensaje falló TK-{Id}", idTicket);
        }
    }
}
