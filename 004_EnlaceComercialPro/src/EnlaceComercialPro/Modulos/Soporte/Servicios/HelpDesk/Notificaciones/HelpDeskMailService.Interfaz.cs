/*
 * Joins the pieces of HelpDeskMailService to its interface. The lifecycle mails call the piece that
 * sends each one (acknowledgement: NotificarTicketCreadoAsync, agent notice: EnviarMail_TecnicoAsync);
 * the closing summary and new-message notice are carried from the older copy in Services/Crm. The
 * names the pieces give the service's own fields and HTML helpers point at them here.
 */
using System.Net;
using System.Text;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

public partial class HelpDeskMailService
{
    /// <summary>
    /// These properties give other names to fields declared elsewhere in the class. Each read
    /// returns the field's current value, so pieces using these names see the same instances as
    /// _plantillas, _db and _log.
    /// </summary>
    private IPlantillaCorreoService _renderer => _plantillas;
    private ICrmDbContext _connectionFactory => _db;
    private ICrmDbContext _dbCtx => _db;
    private ILogger<HelpDeskMailService> _logger => _log;

    /// <summary>
    /// The parameter is object so dynamic Dapper values can be passed in directly. A null becomes
    /// an empty string before encoding; for example, &lt;b&gt;A&amp;B&lt;/b&gt; comes out as
    /// &amp;lt;b&amp;gt;A&amp;amp;B&amp;lt;/b&amp;gt;.
    /// </summary>
    private static string Html(object? valor) => WebUtility.HtmlEncode(Convert.ToString(valor) ?? string.Empty);
    private static string HtmlEncode(string? s) => Html(s);
    /// <summary>
    /// Encoding runs before the replacements, so the inserted &lt;br&gt; tags are not escaped. CRLF
    /// is folded to LF first; for example, a, CRLF, b becomes a&lt;br&gt;b instead of leaving a
    /// carriage return before the tag.
    /// </summary>
    private static string HtmlMultilinea(string? s) => Html(s).Replace("\r\n", "\n").Replace("\n", "<br>");
    private static string MensajeParaCorreo(string? s) => HtmlMultilinea(s);
    /// <summary>
    /// Callers pair these two: the text from ObtenerPieHtmlAsync is passed to BloquePie, as
    /// AvisoClienteAsync does below.
    /// </summary>
    private Task<string> ObtenerPieHtmlAsync(int idTicket) => TokenRecuperacionAsync(idTicket);
    private static string BloquePie(string link) => Link(link);

    // Names the AcuseCreacion and AvisoSoporte pieces and the SynoBex piece give the same fields and helpers.
    private IPlantillaCorreoService _templatesRepo => _plantillas;
    private ICrmDbContext _conectorLocal => _db;
    private ICrmDbContext _dbManager => _db;
    private ILogger<HelpDeskMailService> _loggerLocal => _log;
    private IOutboxService _outboxService => _outbox;
    private INotificacionesService _notificaciones => _notif;
    private INotificacionesService _notificacionesService => _notif;
    /// <summary>
    /// A new CorreoHelpDesk is built on every read of this property, over the same _plantillas and
    /// _smtp, and it keeps nothing of its own between calls.
    /// </summary>
    private CorreoHelpDesk _mailService => new(_plantillas, _smtp);
    /// <summary>
    /// Being const, this requires HelpDeskNotificador.EvAlta to be a compile-time constant, and its
    /// value is copied into this class at compile time.
    /// </summary>
    private const string KeyNotificarCreacion = HelpDeskNotificador.EvAlta;
    private const string SOPORTE_MODULO = "helpdesk";
    private const string SOPORTE_SOLICITUDES_CLAVE = "ticket";
    private static string EscapeHtml(string? s) => Html(s);
    private static string EscaparHtml(string? s) => Html(s);
    private Task<string> ObtenerPieCorreoAsync(int idTicket) => ObtenerPieHtmlAsync(idTicket);
    private static string PieCorreoHtml(string link) => Link(link);
    /// <summary>
    /// Both gates read the same internal-notice setting, and the two recipient lookups below return
    /// the same admin list.
    /// </summary>
    private Task<bool> NotificacionesHabilitadasAsync() => AvisosInternosActivosAsync();
    private Task<bool> DebeNotificarAgentesAsync() => AvisosInternosActivosAsync();
    private Task<List<string>> ObtenerCorreosSoporteAsync() => ObtenerDestinatariosAdminAsync();
    private Task<List<string>> ObtenerDestinatariosAgentesAsync() => ObtenerDestinatariosAdminAsync();
    private Task<(string, string, string, string)?> ObtenerResumenTicketAsync(int idTicket) => ObtenerDatosTicketAsync(idTicket);

    /// <summary>Subject, requester name, requester address (account first, then the ticket's contact) and subject again as the notice text (the survey's recipient query).</summary>
    private async Task<(string, string, string, string)?> ObtenerDatosTicketAsync(int idTicket)
    {
        using var conn = _db.OpenConnection();
        var datos = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT u.email, t.EmailContacto AS email_contacto, u.nombre_completo, t.Asunto
                FROM soporte.Tickets t
                JOIN dbo.usuarios u ON u.IdUsuario = t.IdUsuarioCreador
                WHERE t.IdTicket = @id", new { id = idTicket });
        // The inner JOIN to dbo.usuarios means a ticket whose creator has no user row also returns
        // null, just like an unknown id.
        if (datos == null) return null;
        string email = ((string?)datos.email ?? "").Trim();
        // The account address wins when it has text. For example, email " " and contact "c@d"
        // gives "c@d". If both are blank, the recipient is an empty string.
        string destinatario = !string.IsNullOrWhiteSpace(email) ? email : ((string?)datos.email_contacto ?? "").Trim();
        string asunto = (string?)datos.Asunto ?? "";
        // The subject fills both the first and the fourth item, and a null name becomes an empty
        // string.
        return (asunto, (string?)datos.nombre_completo ?? "", destinatario, asunto);
    }

    /// <summary>The template checks and the direct send the pieces call through one field.</summary>
    private sealed class CorreoHelpDesk(IPlantillaCorreoService plantillas, SmtpEmailService smtp)
    {
        /// <summary>
        /// The primary-constructor parameters are captured, so each member forwards its arguments
        /// unchanged to the service given at construction.
        /// </summary>
        public Task<bool> DebeEnviarAsync(string evento, string? empresa) => plantillas.DebeEnviarAsync(evento, empresa);
        public Task<(string Asunto, string Cuerpo)?> RenderAsync(string evento, object modelo, string? empresa) => plantillas.RenderAsync(evento, modelo, empresa);
        public Task<bool> EnviarConCuentaOSistemaAsync(int? idCliente, string destinatario, string asunto, string cuerpoHtml)
            => smtp.EnviarConCuentaOSistemaAsync(idCliente, destinatario, asunto, cuerpoHtml);
    }

    public Task EnviarAcuseAltaAsync(int idTicket) => NotificarTicketCreadoAsync(idTicket);

    /// <summary>
    /// The assigned notice passes its event, so it can be switched off and can use a template; the
    /// rest of the work is in AvisoClienteAsync.
    /// </summary>
    public Task EnviarAvisoAsignadoAsync(int idTicket)
        => AvisoClienteAsync(idTicket, HelpDeskNotificador.EvAsignado, $"Ticket #{idTicket} asignado", "ya fue asignado a un agente");

    /// <summary>
    /// A null event skips both the enabled check and rendering, so when a recipient is found this
    /// notice always goes out with the fixed subject and body.
    /// </summary>
    public Task EnviarAvisoEnProcesoAsync(int idTicket)
        => AvisoClienteAsync(idTicket, null, $"Ticket #{idTicket} en proceso", "está en proceso");

    /// <summary>
    /// There is no try here, so a failure while queueing reaches the caller and the admins after it
    /// get nothing. An empty admin list, which a failed lookup also returns, queues nothing.
    /// </summary>
    public async Task EnviarAvisoNuevoTicketInternoAsync(int idTicket)
    {
        if (!await AvisosInternosActivosAsync()) return;
        foreach (var destino in await ObtenerDestinatariosAdminAsync())
            await _outbox.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = destino,
                Asunto = $"[Soporte] Nuevo ticket #{idTicket}",
                CuerpoHtml = $"<p>Se registró el ticket #{idTicket}.</p>",
                CuerpoTexto = $"Se registró el ticket #{idTicket}.",
                IdTicket = idTicket
            }, "helpdesk");
    }

    public async Task EnviarAvisoAsignadoAgenteAsync(int idTicket)
    {
        // The internal-notice gate is checked here first, and EnviarMail_TecnicoAsync then applies
        // its own template and manual-close gates.
        if (await AvisosInternosActivosAsync()) await EnviarMail_TecnicoAsync(idTicket);
    }

    /// <summary>Mail to the ticket's requester (the survey's recipient query): template when the event has one, else fixed text.</summary>
    private async Task AvisoClienteAsync(int idTicket, string? evento, string asuntoDefault, string estadoTexto)
    {
        try
        {
            // This check runs inside the try, so unlike the creation notice, a failure here is
            // only logged.
            if (evento != null && !await _plantillas.DebeEnviarAsync(evento, null)) return;
            using var conn = _db.OpenConnection();
            var datos = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT u.email, t.EmailContacto AS email_contacto, u.nombre_completo, t.Asunto
                FROM soporte.Tickets t
                JOIN dbo.usuarios u ON u.IdUsuario = t.IdUsuarioCreador
                WHERE t.IdTicket = @id", new { id = idTicket });
            // The null-conditional reads let a missing ticket or creator fall through to a blank
            // recipient, so the method returns at the check below instead of throwing.
            string email = ((string?)datos?.email ?? "").Trim();
            string emailContacto = ((string?)datos?.email_contacto ?? "").Trim();
            string destinatario = !string.IsNullOrWhiteSpace(email) ? email : emailContacto;
            if (string.IsNullOrWhiteSpace(destinatario)) return;

            string nombre = Html((string?)datos?.nombre_completo), titulo = Html((string?)datos?.Asunto);
            // The model keys are folio, asunto and cliente, with folio built as TK- plus the id;
            // for example, ticket 42 gives TK-42.
            var render = evento == null ? null : await _plantillas.RenderAsync(evento, new { folio = $"TK-{idTicket}", asunto = titulo, cliente = nombre }, null);
            // Subject and body fall back separately, and the footer is appended to either body
            // before queueing.
            string cuerpo = render?.Cuerpo ?? $"<p>Hola {nombre},</p><p>Tu ticket #{idTicket} «{titulo}» {estadoTexto}.</p>";
            await _outbox.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = destinatario,
                Asunto = render?.Asunto ?? asuntoDefault,
                CuerpoHtml = cuerpo + BloquePie(await ObtenerPieHtmlAsync(idTicket)),
                CuerpoTexto = $"Tu ticket #{idTicket} {estadoTexto}.",
                IdTicket = idTicket
            }, "helpdesk");
        }
        catch (Exception ex)
        {
            // Failures are logged as warnings and not rethrown, so callers cannot tell a skipped
            // notice from a failed one.
            _log.LogWarning(ex, "Aviso al cliente del ticket {Id} falló", idTicket);
        }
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
            // No ticket, or a null or empty email from the optional prospect join, ends the method
            // with nothing logged.
            if (ticket == null || string.IsNullOrEmpty((string)ticket.Email)) return;

            // Only messages with Interno = 0 are listed, oldest first, on the same open
            // connection.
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
                // Sender and body are encoded with Html, not HtmlMultilinea, so line breaks inside
                // a body do not become <br>. The date prints as day/month and 24-hour time.
                sb.AppendLine($"<tr><td><b>{Html(m.Remitente)}</b> · {m.FechaCreacion:dd/MM HH:mm}</td></tr>");
                sb.AppendLine($"<tr><td style='border-bottom:1px solid #e2e8f0;padding:6px'>{Html(m.Cuerpo)}</td></tr>");
            }
            sb.AppendLine("</table>");
            // The finished HTML goes only to the log: the recipient at information level and the
            // full body at debug level.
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
    /// The row is looked up by idMensaje alone; idTicket is used only in the log lines.
    /// </summary>
    public async Task EnviarNotificacionNuevoMensajeAsync(int idTicket, int idMensaje)
    {
        try
        {
            using var conn = _db.OpenConnection();
            var datos = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT m.Cuerpo, m.Remitente, m.Interno,
                           t.Titulo, pr.Nombre AS Cliente, pr.Correo AS Email
                    FROM ECRMP_HelpDesk_Mensajes m
                    INNER JOIN ECRMP_HelpDesk_Tickets t ON t.IdTicket = m.IdTicket
                    LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = t.IdProspecto
                    WHERE m.IdMensaje = @id", new { id = idMensaje });
            // Internal messages, an unknown message id and a missing prospect email all return
            // before anything is logged.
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
