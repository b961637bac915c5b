/*
 * When a ticket closes, this builds a satisfaction survey email for the ticket's prospect and
 * queues it through the outbox under the "CSAT" category. It reads the ticket and prospect
 * contact, then gets or reuses the invitation token from the CSAT service. It builds the survey
 * link from the configured base URL and renders HTML with three quick-rating links plus a
 * plain-text fallback. Any exception is logged as a warning and turned into 0, the same value
 * returned when the prospect has no email, so survey problems do not reach the caller.
 */
using Dapper;
using EnlaceComercialPro.Services.Crm.Outbox;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Csat;

/// <summary>
/// Auto-concierge CSAT: al cerrar un ticket, encolar email al cliente con CTA 👍/👎 + link a /csat.
/// </summary>
public class CsatTriggerService : ICsatTriggerService
{
    private readonly Services.Crm.ICrmDbContext _db;
    private readonly ICsatService _csat;
    private readonly IOutboxService _outbox;
    private readonly IConfiguration _config;
    private readonly ILogger<CsatTriggerService> _logger;

    public CsatTriggerService(
        Services.Crm.ICrmDbContext db,
        ICsatService csat,
        IOutboxService outbox,
        IConfiguration config,
        ILogger<CsatTriggerService> logger)
    {
        _db = db;
        _csat = csat;
        _outbox = outbox;
        _config = config;
        _logger = logger;
    }

    public async Task<long> EnviarEncuestaAlCerrarAsync(int idTicket)
    {
        try
        {
            using var cnn = _db.OpenConnection();
            // The row is dynamic. With no matching ticket, t is null, the null-conditional below
            // yields an empty email, and the method returns 0.
            var t = await cnn.QueryFirstOrDefaultAsync(@"
                    SELECT t.IdTicket, t.Titulo, t.FechaCreacion, t.FechaCierre,
                           pr.Nombre AS ClienteNombre, pr.Correo AS ClienteEmail, pr.Empresa AS ClienteEmpresa
                    FROM ECRMP_HelpDesk_Tickets t
                    LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = t.IdProspecto
                    WHERE t.IdTicket = @id", new { id = idTicket });
            string email = (string?)t?.ClienteEmail ?? "";
            if (string.IsNullOrWhiteSpace(email))
            {
                _logger.LogInformation("CSAT TK-{Id}: cliente sin email — saltado", idTicket);
                return 0;
            }

            // Because the invitation service reuses the ticket's latest token, closing the same
            // ticket again queues another email carrying the same link.
            var token = await _csat.GenerarInvitacionAsync(idTicket, email);
            // The trailing slash is trimmed so base plus "/csat/" has a single slash. A missing
            // BaseUrl leaves the link relative, starting at "/csat/".
            var csatBase = (_config["AppSettings:BaseUrl"]?.TrimEnd('/') ?? "");
            var appUrl = $"{csatBase}/csat/{token}";

            var asunto = $"¿Cómo fue tu experiencia con el ticket TK-{idTicket}?";

            // t is non-null here because a missing ticket already returned through the empty-email
            // check. Name and title are HTML-encoded, while the token is URL-safe and inserted as
            // is. The c values 5, 3 and 1 all lie within the 1–5 range that ResponderAsync
            // accepts.
            var html = $@"
                    <div style='font-family:Inter,Arial,sans-serif;max-width:560px;color:#1e293b'>
                        <h2 style='color:#2563eb'>Hola {System.Net.WebUtility.HtmlEncode((string?)t.ClienteNombre ?? "")},</h2>
                        <p>Tu ticket <strong>{System.Net.WebUtility.HtmlEncode((string?)t.Titulo ?? "")}</strong> (TK-{idTicket}) fue cerrado.</p>
                        <p>Nos interesa tu opinión. ¿Cómo calificarías la atención?</p>
                        <p style='text-align:center;margin:24px 0'>
                            <a href='{appUrl}?c=5' style='display:inline-block;padding:10px 16px;background:#16a34a;color:#fff;border-radius:6px;text-decoration:none;margin:0 4px'>😀 Excelente</a>
                            <a href='{appUrl}?c=3' style='display:inline-block;padding:10px 16px;background:#f59e0b;color:#fff;border-radius:6px;text-decoration:none;margin:0 4px'>😐 Regular</a>
                            <a href='{appUrl}?c=1' style='display:inline-block;padding:10px 16px;background:#dc2626;color:#fff;border-radius:6px;text-decoration:none;margin:0 4px'>😟 Mala</a>
                        </p>
                        <p style='color:#64748b;font-size:.85rem'>O calificá detalladamente: <a href='{appUrl}'>responder encuesta</a></p>
                    </div>";

            // The outbox id becomes the method's result, and IdTicket is passed along with the
            // message.
            var outId = await _outbox.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = email,
                Asunto = asunto,
                CuerpoHtml = html,
                CuerpoTexto = $"Califica tu experiencia en {appUrl}",
                IdTicket = idTicket,
            }, "CSAT");

            return outId;
        }
        catch (Exception ex)
        {
            // Swallowing the error keeps the ticket-closing flow going when the survey fails.
            _logger.LogWarning(ex, "CSAT trigger TK-{Id} falló", idTicket);
            return 0;
        }
    }
}
