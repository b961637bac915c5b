/*
 * Holds the data access, logging, template, outbox, chat, SMTP, HTTP, configuration and
 * notification dependencies used to send help-desk emails, plus small helpers those sends rely on.
 * The helpers HTML-encode values for bodies and subjects, fetch a ticket's recovery link, read the
 * internal-notices setting and load a ticket's addresses in one query. Several dependencies are
 * optional, so the helpers fall back to empty strings or defaults instead of throwing.
 */
using System.Net.Mail;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketChat;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

/// <summary>Envio automatico de correos de HelpDesk.</summary>
public partial class HelpDeskMailService : IHelpDeskMailService
{
    private readonly ICrmDbContext _db;
    private readonly ILogger<HelpDeskMailService> _log;
    private readonly SmtpEmailService _smtp;
    private readonly IPlantillaCorreoService _plantillas;
    private readonly IOutboxService _outbox;
    private readonly ITicketChatService _chat;
    private readonly IHttpContextAccessor _http;
    private readonly IConfiguration _config;
    private readonly ICrmConfigService _crmCfg;
    private readonly INotificacionesService _notif;

    private const string FlagAvisosInternos = "helpdesk.avisos.internos";

    /// <summary>
    /// Everything after the outbox service defaults to null, which is why the helpers check for
    /// null before using the chat or configuration services.
    /// </summary>
    public HelpDeskMailService(ICrmDbContext db, ILogger<HelpDeskMailService> log,
        IPlantillaCorreoService plantillas, IOutboxService outbox,
        ITicketChatService chat = null!, SmtpEmailService smtp = null!,
        IHttpContextAccessor http = null!, IConfiguration config = null!,
        ICrmConfigService crmCfg = null!, INotificacionesService notif = null!)
    {
        _db = db;
        _log = log;
        _plantillas = plantillas;
        _outbox = outbox;
        _chat = chat;
        _smtp = smtp;
        _http = http;
        _config = config;
        _crmCfg = crmCfg;
        _notif = notif;
    }

    private static string E(object? o) => System.Net.WebUtility.HtmlEncode(o?.ToString() ?? "");
    /// <summary>
    /// Null, empty or whitespace links produce an empty string, so callers can always append the
    /// result; otherwise the link is HTML-encoded before it goes into the href.
    /// </summary>
    private static string Link(string link) => string.IsNullOrWhiteSpace(link)
        ? ""
        : $"<p><a href=\"{System.Net.WebUtility.HtmlEncode(link)}\">{System.Net.WebUtility.HtmlEncode(link)}</a></p>";
    private async Task<string> TokenRecuperacionAsync(int idTicket)
    {
        // An empty string here or from the catch means the mail is built without a recovery link
        // rather than failing the whole send.
        if (_chat == null) return "";
        try
        {
            return await _chat.ConstruirLinkAsync(idTicket);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "[S9F6.5] No se pudo construir link de recuperación para ticket {Id}.", idTicket);
            return "";
        }
    }

    /// <summary>Escapa saltos de línea del subject para evitar inyección SMTP. Reemplaza \r y \n dentro del asunto con espacios.</summary>
    private static string Asunto(object? o)
    {
        // The value is encoded first and line breaks are removed afterwards, so "A\r\nB" becomes
        // "A  B" with two spaces.
        return E(o)
            .Replace("\r", " ")
            .Replace("\n", " ");
    }

    // S9F6.8: flag que controla los avisos internos. Default true.
    private async Task<bool> AvisosInternosActivosAsync()
    {
        try
        {
            // A missing configuration service, or any error while reading the setting, yields
            // true, keeping internal notices on.
            if (_crmCfg == null) return true;
            return await _crmCfg.GetBoolAsync(FlagAvisosInternos, true);
        }
        catch { return true; }
    }

    private async Task<(string SoporteEmailPT, string SoporteEmailES, string AgenteEmail, string SeguidorEmail)?> CargarDireccionesTicketAsync(int idTicket)
    {
        using var cn = _db.OpenConnection();
        // The inner join on Cuenta returns no row when the account is missing, while the left
        // joins keep the row with null emails when no agent or follower is set.
        var row = await cn.QueryFirstOrDefaultAsync<dynamic>(@"
                select c.EmailPT as SoporteEmailPT, c.EmailES as SoporteEmailES,
                       u.Email as AgenteEmail, us.Email as SeguidorEmail
                  from dbo.ticket t
                  join dbo.Cuenta c on c.IdCuenta = t.IdCuenta
                  left join dbo.Usuario u on u.IdUsuario = t.IdAgente_Asignado
                  left join dbo.Usuario us on us.IdUsuario = t.IdAgenteSeguidor
                 where t.Id = @idTicket;", new { idTicket });
        if (row == null) return null;
        // Null columns become empty strings, so null is returned only when no row was found.
        return ((string)row.SoporteEmailPT ?? "", (string)row.SoporteEmailES ?? "", (string)row.AgenteEmail ?? "", (string)row.SeguidorEmail ?? "");
    }
}
