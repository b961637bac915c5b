/*
 * Exposes the two anonymous endpoints of the messaging webhook, both for the Principal channel.
 * The GET echoes the subscription challenge once the service accepts the mode and verify token.
 * The POST reads the raw body and hands it, with the HTTP context, to the service for checking and
 * processing. The controller keeps no state of its own; all checks live in the injected service.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppWebhook;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Webhook que recibe confirmaciones de lectura de WhatsApp (entrega + read
/// receipts). Se da de alta en Meta Business Suite; Meta verifica con un GET
/// (suscripción) y entrega cada estado con un POST (firmado X-Hub-Signature-256).
/// NO hace login, NO audita: no hay usuario válido que atribuir. Anonymous +
/// [SinAuditoriaCrm]; la autenticidad del POST es la firma, no una cookie.
/// </summary>
[Route("api/whatsapp")]
[ApiController]
[AllowAnonymous]
[SinAuditoriaCrm]
public class WhatsAppController : ControllerBase
{
    private readonly WhatsAppWebhookServicio _svc;
    private readonly ILogger<WhatsAppController> _logger;

    public WhatsAppController(WhatsAppWebhookServicio svc, ILogger<WhatsAppController> logger)
    {
        _svc = svc;
        _logger = logger;
    }

    /// <summary>Verificación de suscripción de Meta: eco del challenge (text/plain).</summary>
    [HttpGet("webhook")]
    [AllowAnonymous]
    public IActionResult VerifyWebhook(
        [FromQuery(Name = "hub.mode")] string? mode,
        [FromQuery(Name = "hub.challenge")] string? challenge,
        [FromQuery(Name = "hub.verify_token")] string? verifyToken)
    {
        // When the service rejects the mode or token, the answer is 401 and the challenge is not
        // echoed, so the subscription is not confirmed.
        if (!_svc.VerificarSuscripcion(mode, verifyToken, CanalWebhook.Principal))
            return Unauthorized();
        return Ok(challenge);
    }

    /// <summary>Eventos de estado (POST). Siempre 200 salvo firma inválida (401).</summary>
    [HttpPost("webhook")]
    [RequestSizeLimit(1_000_000)]
    [AllowAnonymous]
    public async Task<IActionResult> ReceiveMessage()
    {
        try
        {
            using var reader = new StreamReader(Request.Body);
            var body = await reader.ReadToEndAsync();

            // The body is read as raw text rather than model-bound, and passed to the service
            // together with HttpContext.
            var ok = await _svc.RecibirAsync(HttpContext, body, CanalWebhook.Principal);
            if (!ok)
                return Unauthorized();   // ÚNICO status de rechazo (firma inválida)

            return Ok(new { success = true });
        }
        catch (Exception ex)
        {
            // Any exception from reading or processing is logged by its message only and still
            // answered with an empty 200, so only a false result from the service yields 401.
            _logger.LogError("Error procesando webhook de WhatsApp: " + ex.Message);
            return Ok();   // 200 igual: Meta reintenta ante fallos
        }
    }
}
