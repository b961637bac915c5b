/*
 * Builds and queues an email to the agent assigned to a ticket. EnviarMail_TecnicoAsync first
 * checks the notification gates in _plantillas. It then reads the agent's contact and the ticket's
 * action history over one Dapper connection and renders the message through _plantillas.RenderAsync, or
 * a fixed text if no render comes back. The result is handed to _outbox for later delivery. Every
 * exception is caught and logged, so callers never see a failure.
 */
using Dapper;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using MimeKit;
using System;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using System.Linq;
using System.Text;
using EnlaceComercialPro.Modulos.Crm.Datos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones
{
    public partial class HelpDeskMailService : IHelpDeskMailService
    {


        // ==============================================================
        // Correos HelpDesk para técnicos
        // ==============================================================
        private async Task EnviarMail_TecnicoAsync(int idTicket)
        {
            try
            {
                // Both gates run before the connection opens, so a skipped notification does no
                // database work.
                if (!await _plantillas.DebeEnviarAsync("HelpDeskSoporte")) return;
                if (await _plantillas.EsCierreManualAsync()) return;

                // The connection is disposed when the method exits, after both queries have run.
                using var cn = _dbCtx.OpenConnection();                

                // Because every join is LEFT, any existing ticket yields a row, with nulls where
                // no agent, user, agenda entry or email matches. Blank emails are filtered inside
                // the join, so they become null rather than dropping the row. TOP 1 has no ORDER
                // BY, so an agent with several emails gets an unspecified one.
                var tec = await cn.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT TOP 1 Em.Email, Ag.Nombre, A.NombreApellidos " +
                    "FROM Ticket T " +
                    "LEFT JOIN Agente Ag ON Ag.Id = T.IdAgente " +
                    "LEFT JOIN Auxiliar.dbo.Usuarios Us ON Us.IdAgente = T.IdAgente " +
                    "LEFT JOIN Agenda A  ON A.IdUsuario = Us.Id AND A.Tipo = 1 " +
                    "LEFT JOIN EmailsAgenda Em ON Em.IdAgenda = A.Id AND Em.Email <> '' " +
                    "WHERE T.Id = @id", new { id = idTicket });

                // This is null only when no ticket has this id.
                if (tec == null) return;

                // Obtener el email y nombre del técnico
                string email = ((string)tec.Email ?? "").Trim();
                string nombre = ((string)tec.Nombre ?? "").Trim();
                // The email wins when present; otherwise the trimmed agent name is used. For
                // example, Email null and Nombre " T1 " gives destino "T1".
                string destino = !string.IsNullOrWhiteSpace(email) ? email : nombre;

                // Validar que tenemos un destinatario
                if (string.IsNullOrWhiteSpace(destino)) return;

                // Obtener historial de acciones del ticket
                var acciones = await cn.QueryAsync<dynamic>(
                    @"SELECT a.Fecha, a.IdTipo, ta.Descripcion as Tipo, a.Observaciones
                      FROM TicketAcciones a
                      LEFT JOIN TipoAccion ta ON ta.Id = a.IdTipo
                      WHERE a.IdTicket = @id
                      ORDER BY a.Fecha DESC",
                    new { id = idTicket });

                // Actions come newest first. A ticket with no actions still produces the header
                // and separator lines.
                var sb = new StringBuilder();
                sb.AppendLine("HISTORIAL DEL TICKET:");
                foreach (var acc in acciones)
                {
                    // A null or non-DateTime Fecha prints as an empty date.
                    var fecha = acc.Fecha is DateTime dt ? dt.ToString("dd/MM/yyyy HH:mm:ss") : "";
                    sb.AppendLine($"\na) {Html((string)acc.Tipo)} - {fecha}");
                    sb.AppendLine($"- Observaciones: {HtmlMultilinea((string)acc.Observaciones)}");
                }
                sb.AppendLine("----------------------------------------");
                string historial = sb.ToString();

                // Datos del ticket para la plantilla
                var modelo = new
                {
                    numero = idTicket,
                    folio = $"HD-{idTicket}",
                    cliente_nombre = Html((string)tec.Cliente),
                    estado = Html((string)tec.Estado),
                    titulo = Html((string)tec.Titulo),
                    historial = historial
                };

                var render = await _plantillas.RenderAsync("HelpDeskSoporte", modelo, null);

                string asunto;
                string cuerpoHtml;
                // A render with no value falls back to the fixed text below. When it has a value,
                // Item1 is the subject and Item2 the HTML body.
                if (render.HasValue)
                {
                    asunto = render.Value.Item1;
                    cuerpoHtml = render.Value.Item2;
                }
                else
                {
                    var cuerpo = new StringBuilder();
                    cuerpo.AppendLine($"Ticket #{idTicket}");
                    cuerpo.AppendLine($"Cliente: {Html((string)tec.Cliente)} - Estado: {Html((string)tec.Estado)}");
                    cuerpo.AppendLine($"Título: {Html((string)tec.Titulo)}");
                    cuerpo.AppendLine("");
                    // Append is used rather than AppendLine because historial already ends with a
                    // line break.
                    cuerpo.Append(historial);
                    cuerpo.AppendLine("Este es un mensaje automático generado por el sistema HelpDesk.");
                    asunto = $"Ticket HelpDesk #{idTicket}";
                    cuerpoHtml = cuerpo.ToString();
                }

                // CuerpoTexto is the same one-line text in both branches, whichever body was
                // chosen.
                await _outbox.EncolarEmailAsync(new EncolarEmailRequest
                {
                    Destinatario = destino,
                    Asunto = asunto,
                    CuerpoHtml = cuerpoHtml,
                    CuerpoTexto = $"Ticket HelpDesk #{idTicket}.",
                    IdTicket = idTicket
                }, "EnlaceComercialPro/HelpDesk");
            }
            catch (Exception ex) { _logger.LogError(ex, "Error al enviar email a técnico para ticket {IdTicket}", idTicket); }
        }
    }
}
