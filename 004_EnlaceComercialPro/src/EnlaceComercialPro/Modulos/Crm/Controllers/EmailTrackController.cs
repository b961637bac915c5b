/*
 * Serves anonymous open-tracking and click-tracking endpoints under e/. A signed token in t
 * carries the send id and, for clicks, the target URL. Recording goes through the outbox service,
 * but a failed recording never changes the response. Both endpoints resolve the signing secret
 * through ResolverSecretoAsync before parsing the token.
 */
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>Tracking de campañas CRM: apertura (pixel) y clic (redirección). Tokens HMAC, sin sesión.</summary>
[AllowAnonymous]
[Route("e")]
public partial class EmailTrackController : Controller
{
    private readonly IOutboxService _outbox;
    private readonly ICrmDbContext _crm;
    private readonly IConfiguration _config;

    // GIF 1x1 transparente
    private static readonly byte[] PixelGif = Convert.FromBase64String(
        "R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7");

    public EmailTrackController(IOutboxService outbox, ICrmDbContext crm, IConfiguration config)
    {
        _outbox = outbox;
        _crm = crm;
        _config = config;
    }

    [HttpGet("o")]
    public async Task<IActionResult> Abrir([FromQuery] string? t)
    {
        var secret = await ResolverSecretoAsync(_config, _crm);
        // An invalid or missing token still gets the image. Only the event recording is skipped.
        if (EmailTrackToken.TryParse(t, secret, out var enviadoId, out _, out _))
        {
            try
            {
                var ip = HttpContext.Connection.RemoteIpAddress?.ToString();
                var ua = Request.Headers["User-Agent"].ToString();
                await _outbox.RegistrarEventoAsync(enviadoId, "crm_email_abrir", null, ip, ua);
            }
            catch { /* el tracking nunca debe romper el render del pixel */ }
        }

        // Cache is disabled so that each time the message is shown, the image is fetched again and
        // can be recorded as another open.
        Response.Headers["Cache-Control"] = "no-store, no-cache, must-revalidate, max-age=0";
        return File(PixelGif, "image/gif");
    }

    [HttpGet("c")]
    public async Task<IActionResult> Clic([FromQuery] string? t)
    {
        var secret = await ResolverSecretoAsync(_config, _crm);
        // The request is sent to the site root unless the token is valid and its URL is absolute
        // with an http or https scheme. A relative path like /x, or a mailto: URL, ends at /.
        if (!EmailTrackToken.TryParse(t, secret, out var enviadoId, out _, out var url)
            || !Uri.TryCreate(url, UriKind.Absolute, out var absUri)
            || (!string.Equals(absUri.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase)
                && !string.Equals(absUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)))
        {
            return Redirect("/");
        }

        // Recording errors are swallowed, so the redirect still happens.
        try
        {
            var ip = HttpContext.Connection.RemoteIpAddress?.ToString();
            var ua = Request.Headers["User-Agent"].ToString();
            await _outbox.RegistrarEventoAsync(enviadoId, "crm_email_click", url, ip, ua);
        }
        catch { /* no bloquea la redirección */ }

        // url cannot be null here, because Uri.TryCreate succeeded on it.
        return Redirect(url!);
    }
}
