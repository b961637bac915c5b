/*
 * Queues a satisfaction-survey email for a closed ticket. It reads the requester's address from
 * the ticket and user tables, gets an invitation token from the CSAT service, and stores the
 * chosen address on that invitation. It then builds an HTML timeline of the ticket's comments,
 * renders the "Encuesta" template or a fallback body, and hands the message to the outbox under
 * the "csat" category. Any exception is logged and turned into 0, so callers only ever see an
 * outbox id or 0.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using Microsoft.AspNetCore.Http;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;

/// <summary>
/// Dispara la encuesta CSAT al cerrarse un ticket. Fire-and-forget: si algo falla
/// no afecta el cierre del ticket. El envio del correo pasa por el outbox.
/// </summary>
public class CsatTriggerService : ICsatTriggerService
{
    private readonly ICrmDbContext _db;
    private readonly ICsatService _csat;
    private readonly IOutboxService _outbox;
    private readonly IConfiguration _config;
    private readonly ILogger<CsatTriggerService> _logger;
    // Plantilla HTML con layout corporativo (mismo sistema que notificaciones).
    private readonly IPlantillaCorreoService _plantillas;
    // Para resolver la URL publica del sistema.
    private readonly IHttpContextAccessor _http;

    /// <summary>
    /// All collaborators arrive through constructor injection; the HTTP accessor is only read to
    /// resolve the public base URL.
    /// </summary>
    public CsatTriggerService(ICrmDbContext db, ICsatService csat, IOutboxService outbox,
        IConfiguration config, ILogger<CsatTriggerService> logger,
        IPlantillaCorreoService plantillas, IHttpContextAccessor http)
    {
        _db = db; _csat = csat; _outbox = outbox; _config = config; _logger = logger;
        _plantillas = plantillas;
        _http = http;
    }

    /// <summary>
    /// Returns the outbox id of the queued email, or 0 when the send is skipped or fails. Setting
    /// forzar to true bypasses both the template send setting and the existing-invitation check.
    /// </summary>
    public async Task<long> EnviarEncuestaAlCerrarAsync(int idTicket, bool forzar = false)
    {
        try
        {
            // Unless forced, the "Encuesta" template's send setting decides whether any work
            // happens; nothing is read or written before this check.
            if (!forzar && !await _plantillas.DebeEnviarAsync("Encuesta", null)) return 0;
            using var conn = _db.OpenConnection();

            // Datos del ticket + emails y nombre completo del usuario solicitante.
            var datos = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT u.email, t.EmailContacto AS email_contacto, u.nombre_completo, t.Asunto
                FROM soporte.Tickets t
                JOIN dbo.usuarios u ON u.IdUsuario = t.IdUsuarioCreador
                WHERE t.IdTicket = @id", new { id = idTicket });

            // A missing ticket leaves datos null, so both addresses become empty and the method
            // returns at the blank-recipient check below.
            string email = ((string?)datos?.email ?? "").Trim();
            string emailContacto = ((string?)datos?.email_contacto ?? "").Trim();
            // The user's account email wins, and the ticket contact email is only a fallback. For
            // example, email "  " trims to empty and contact "a@x" gives "a@x".
            string destinatario = !string.IsNullOrWhiteSpace(email) ? email : emailContacto;
            if (string.IsNullOrWhiteSpace(destinatario))
            {
                _logger.LogWarning("CSAT: ticket {Id} sin email de solicitante, no se envia encuesta.", idTicket);
                return 0;
            }

            // Evita duplicados: si ya se envio o contesto, no reenviar (salvo forzar).
            var invExistente = await _csat.ObtenerPorTicketAsync(idTicket);
            if (!forzar && invExistente != null && (invExistente.Confirmacion != null || invExistente.EmailEnviado != null))
            {
                _logger.LogWarning("CSAT: ticket {Id} ya tiene encuesta, no se reenvia.", idTicket);
                return 0;
            }

            // Genera/actualiza token e invitacion (queda pendiente de envio).
            var token = await _csat.GenerarInvitacionAsync(idTicket, destinatario);
            // The token is the key back to the invitation row just created or updated, so the
            // recipient is recorded on that row.
            await conn.ExecuteAsync(
                "UPDATE soporte.CsatInvitaciones SET EmailDestino = @email WHERE Token = @token",
                new { email = destinatario, token });

            // ============ ENCOLAR AL SERVICIO CRM OUTBOX ============
            var baseUrl = TicketNotificacionHelper
                .ResolverBaseUrl(_http?.HttpContext?.Request, _config)
                .TrimEnd('/');
            var enlace = $"{baseUrl}/encuesta/{token}";

            // Timeline ascendente: del mas viejo (arriba) al mas nuevo (abajo).
            var comentarios = await conn.QueryAsync<dynamic>(@"
                SELECT FechaISO, NombreUsuario, Comentario
                FROM soporte.Tickets_VwComentarios
                WHERE IdTicket = @id
                ORDER BY FechaISO ASC;", new { id = idTicket });
            var sb = new System.Text.StringBuilder();
            sb.Append("<div style='font-family:Arial,Helvetica,sans-serif;font-size:14px;color:#222;line-height:1.5;'>");
            foreach (var comen in comentarios)
            {
                // Only a real DateTime gets formatted, as day/month/year with 12-hour time; any
                // other value, including null, leaves the date blank.
                var fecha = comen.FechaISO is DateTime f ? f.ToString("dd/MM/yyyy hh:mm tt") : "";
                var usuario = System.Net.WebUtility.HtmlEncode((string?)comen.NombreUsuario ?? "");
                // Comment text is HTML-encoded before line breaks become br tags, so the inserted
                // tags are the only markup in each comment.
                var comentarioHtml = System.Net.WebUtility.HtmlEncode((string?)comen.Comentario ?? "")
                    .Replace("\r\n", "<br>").Replace("\n", "<br>");

                sb.Append($@"
                    <div style='padding-bottom:20px;'>
                        <span style='font-size:12px;color:#666;display:inline-block;margin-bottom:4px;'>
                            <strong>{usuario}</strong> &mdash; {fecha}
                        </span><br>
                        <div style='color:#333;'>{comentarioHtml}</div>
                    </div>");
            }
            sb.Append("</div>");
            var resumen = sb.ToString();

            // datos is non-null here because the recipient check already returned for a missing
            // ticket.
            string nombre = System.Net.WebUtility.HtmlEncode((string?)datos.nombre_completo ?? "");
            string titulo = System.Net.WebUtility.HtmlEncode((string?)datos.Asunto ?? "");

            // Plantilla HTML con layout corporativo.
            var render = await _plantillas.RenderAsync("Encuesta", new
            {
                cliente_nombre = nombre,
                titulo,
                folio = $"TK-{idTicket}",
                numero = idTicket,
                historial = resumen,
                link = enlace
            }, null);

            // A null render result means the template path produced nothing, so the built-in
            // subject and body below are used instead.
            string asunto = render?.Asunto ?? $"Ticket #{idTicket} - Evalua tu experiencia";
            // The fallback body reuses the same encoded name, title, history block and link that
            // were passed to the template.
            string cuerpo = render?.Cuerpo ?? $@"
<p>Hola {nombre},</p>
<p>Tu ticket ""{titulo}"" (#{idTicket}) ha sido cerrado. Nos interesa mucho conocer tu experiencia:
qué tan buena fue la atención. Solo toma un par de minutos.</p>
<p style='margin-top:14px;'>Historial:</p>{resumen}
<p><a href='{enlace}' style='display:inline-block;padding:10px 18px;background:#28a745;color:#fff;
text-decoration:none;border-radius:6px;'>Contestar encuesta</a></p>
<p>Si el botón no funciona, copia este enlace en tu navegador:</p><p><a href='{enlace}'>{enlace}</a></p>
<p>Precisamos de mejorar. Gracias por tu tiempo.</p>";

            // The plain-text body always carries the link, so a client that ignores HTML can still
            // reach the survey.
            var outboxId = await _outbox.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = destinatario,
                Asunto = asunto,
                CuerpoHtml = cuerpo,
                CuerpoTexto = $"Por favor evalúa tu experiencia del ticket #{idTicket}. Ingresa al enlace: {enlace}",
                IdTicket = idTicket
            }, "csat");

            return outboxId;
        }
        catch (Exception ex)
        {
            // The error is only logged and 0 is returned, so a failure here never propagates to
            // whoever closed the ticket.
            _logger.LogError(ex, "CSAT: error al enviar encuesta del ticket {Id}", idTicket);
            return 0;
        }
    }
}
