/*
 * Handles the no-login unsubscribe link at e/baja in two steps. GET checks the token and shows a
 * confirmation page, and only POST records the opt-out. Both steps get the signing secret through
 * EmailTrackController.ResolverSecretoAsync, so tokens are checked against the same secret the
 * tracking links use. Every response is a self-contained HTML page built by Pagina, with no view
 * or layout.
 */
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>Enlace "darse de baja" del remitente: token HMAC, sin sesión (LFPDPPP).</summary>
[AllowAnonymous]
[Route("e")]
public class EmailBajaController : Controller
{
    private readonly IOutboxService _outbox;
    private readonly ICrmDbContext _crm;
    private readonly IConfiguration _config;

    public EmailBajaController(IOutboxService outbox, ICrmDbContext crm, IConfiguration config)
    {
        _outbox = outbox;
        _crm = crm;
        _config = config;
    }

    [HttpGet("baja")]
    public async Task<IActionResult> Get([FromQuery] string? t)
    {
        var secret = await EmailTrackController.ResolverSecretoAsync(_config, _crm);
        // A valid token yields the recipient's email, which is escaped before display. The form
        // has no action, so submitting it posts back to this same URL, query string included,
        // where Post reads t again.
        if (EmailUnsubscribeToken.TryParse(t, secret, out var email, out _, out _))
            return Html(Pagina(
                "Confirmar baja", "<p>¿Confirma que desea dar de baja el correo <b>" + Esc(email) +
                "</b> de la lista de mensajes comerciales?</p>" +
                "<form id=\"baja\" method=\"post\"><button class=\"btn\" type=\"submit\">Sí, darme de baja</button></form>",
                "<input type=\"hidden\" form=\"baja\" name=\"t\" value=\"" + Esc(t) + "\">"));
        return Html(Pagina("Enlace no válido", "<p>Este enlace no es válido o ha expirado.</p>", null));
    }

    [HttpPost("baja")]
    [IgnoreAntiforgeryToken]
    public async Task<IActionResult> Post([FromQuery] string? t)
    {
        var secret = await EmailTrackController.ResolverSecretoAsync(_config, _crm);
        // The token is validated again on POST, because a POST can arrive without the GET page
        // ever being shown.
        if (!EmailUnsubscribeToken.TryParse(t, secret, out var email, out var enviadoId, out _))
            return Html(Pagina("Enlace no válido", "<p>Este enlace no es válido o ha expirado.</p>", null));

        // The source is recorded as one-click when the form body carries a field named one-click.
        // Otherwise it is pagina, which is what the confirmation button sends.
        var via = Request.HasFormContentType && Request.Form.ContainsKey("one-click") ? "one-click" : "pagina";
        var ua = Request.Headers["User-Agent"].ToString();
        // An empty User-Agent, or one longer than 200 characters, is replaced by the remote IP,
        // which can be null.
        if (string.IsNullOrEmpty(ua) || ua.Length > 200) ua = HttpContext.Connection.RemoteIpAddress?.ToString();
        await _outbox.RegistrarOptOutAsync(email, enviadoId, "crm_email_baja", via, ua);

        return Html(Pagina("Solicitud registrada",
            $"<p>El correo <b>{Esc(email)}</b> ha sido excluido de futuras comunicaciones comerciales. " +
            "Gracias por su tiempo.</p>", null));
    }

    /// <summary>
    /// The explicit utf-8 charset keeps the accented Spanish text intact.
    /// </summary>
    private ContentResult Html(string html) => new()
    {
        Content = html, ContentType = System.Net.Mime.MediaTypeNames.Text.Html + "; charset=utf-8"
    };

    /// <summary>
    /// Null becomes an empty string, so callers can pass optional values straight in.
    /// </summary>
    private static string Esc(string? s) => System.Net.WebUtility.HtmlEncode(s ?? "");

    /// <summary>
    /// Only titulo is escaped here. cuerpoHtml and extra are inserted raw, so callers must escape
    /// any values inside them, and literal CSS braces are doubled because this is an interpolated
    /// string.
    /// </summary>
    private static string Pagina(string titulo, string cuerpoHtml, string? extra) =>
        $@"<!doctype html><html lang=""es""><head><meta charset=""utf-8"">
<title>{Esc(titulo)} — Enlace Comercial Pro</title>
<style>
body{{font-family:Arial,Helvetica,sans-serif;background:#f5f6f8;color:#1f2937;margin:0}}
.wrap{{max-width:520px;margin:8% auto;background:#fff;border-radius:12px;box-shadow:0 10px 24px rgba(0,0,0,.08);overflow:hidden}}
.top{{height:6px;background:#2ecc71}}.body{{padding:28px 32px}}h1{{font-size:20px;margin:0 0 14px}}
.btn{{display:inline-block;background:#2ecc71;color:#fff;text-decoration:none;border:none;border-radius:8px;padding:12px 22px;font-weight:700;cursor:pointer}}
.foot{{font-size:12px;color:#6b7280;margin-top:18px}}
</style></head><body><div class=""wrap""><div class=""top""></div><div class=""body"">
<h1>{Esc(titulo)}</h1><div>{cuerpoHtml}</div>
<div class=""foot"">Enlace Comercial Pro — Gestión comercial</div></div></div>
{extra}</body></html>";
}
