/*
 * Exposes a GET and a POST webhook route for the AI messaging channel and forwards both to the
 * shared WhatsAppWebhookServicio with the channel fixed to CanalWebhook.Ia. The controller holds
 * no state of its own, and each request is handled independently.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppWebhook;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Webhook dedicado al canal IA de WhatsApp. Cada payload entra por
/// <see cref="WhatsAppWebhookServicio.RecibirAsync"/> con el canal fijo.
/// </summary>
[Route("api/whatsapp-ai")]
[ApiController]
[AllowAnonymous]
[SinAuditoriaCrm]
public class WhatsAppAIController : ControllerBase
{
    private readonly WhatsAppWebhookServicio _svc;
    private readonly ILogger<WhatsAppAIController> _logger;

    public WhatsAppAIController(WhatsAppWebhookServicio svc, ILogger<WhatsAppAIController> logger)
    {
        _svc = svc;
        _logger = logger;
    }

    [HttpGet("webhook")]
    public IActionResult VerifyWebhook(
        [FromQuery(Name = "hub.mode")] string? mode,
        [FromQuery(Name = "hub.challenge")] string? challenge,
        [FromQuery(Name = "hub.verify_token")] string? verifyToken)
    {
        // The service decides from the mode and token alone. A refusal yields 401 and the
        // challenge is never returned.
        if (!_svc.VerificarSuscripcion(mode, verifyToken, CanalWebhook.Ia))
        {
            return Unauthorized();
        }
        // The challenge is echoed back unchanged, whatever its value.
        return Ok(challenge);
    }

    [HttpPost("webhook")]
    [RequestSizeLimit(1_000_000)]
    public async Task<IActionResult> ReceiveMessage()
    {
        try
        {
            // The whole body is read as raw text and passed on unparsed, and the request size
            // limit caps it at 1,000,000 bytes.
            using var reader = new StreamReader(Request.Body);
            var bodyString = await reader.ReadToEndAsync();
            var validade = await _svc.RecibirAsync(HttpContext, bodyString, CanalWebhook.Ia);
            // A false result from the service becomes 401 with no body.
            return validade ? Ok(new { success = true }) : Unauthorized();
        }
        catch (Exception ex)
        {
            // Only the exception message is logged, not the stack trace.
            _logger.LogError("[WHATSAPP_IA] Error receiving/processing webhook: {Message}", ex.Message);
            // Any failure still answers 200, with an empty body.
            return Ok();
        }
    }
}
