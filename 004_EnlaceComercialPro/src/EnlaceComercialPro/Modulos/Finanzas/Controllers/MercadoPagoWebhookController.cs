using EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;
using SynoBex.Modulos.Finanzas.Servicios.MercadoPago;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

/// <summary>
/// Webhook de Mercado Pago (/api/mp/webhook): SIN autenticación JWT
/// (debe responder 200 para que MP no reintente indefinidamente) y SIN
/// validación CSRF, pero CON validación de firma x-signature en el servicio de cobros.
/// </summary>
[Route("api/mp")]
[ApiController]
[AllowAnonymous]
[Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicFormPolicy")]
public class MercadoPagoWebhookController : ControllerBase
{
    private readonly IMpCobroService _cobros;
    private readonly ILogger<MercadoPagoWebhookController> _log;

    public MercadoPagoWebhookController(IMpCobroService cobros, ILogger<MercadoPagoWebhookController> log)
    {
        _cobros = cobros;
        _log = log;
    }

    // Mercado Pago marca el payment id en el query (?data.id=) y el type/topic
    // también en el query.
    [HttpPost("webhook")]
    public async Task<IActionResult> Webhook(
        [FromQuery(Name = "type")] string? type,
        [FromQuery(Name = "topic")] string? topic,
        [FromQuery(Name = "data.id")] string? dataId,
        [FromQuery(Name = "id")] string? id,
        [FromQuery(Name = "empresa")] string? empresa)
    {
        var eventType = type ?? topic ?? "";
        var dataIdValue = dataId ?? id ?? "";

        // El webhook no tiene JWT para identificar la empresa: el query param
        // &empresa= lo indica y se deja en el contexto del request para rutear
        // la conexión (nunca para autenticación).
        if (!string.IsNullOrWhiteSpace(empresa))
        {
            HttpContext.Items[EnlaceComercialPro.Middleware.EmpresaOverrideMiddleware.ContextItemKey] = empresa;
        }

        // Firma HMAC. Si MP_WEBHOOK_SECRET no está configurado se registra
        // pero NO se bloquea (modo compatible).
        var line = Request.Headers["x-request-id"].ToString();
        var sig = Request.Headers["x-signature"].ToString();
        if (!_cobros.ValidarFirmaWebhook(line, sig, dataIdValue))
        {
            _log.LogWarning("[MP WEBHOOK] Firma inválida — rechazado. type={Type} id={Id}", eventType, dataIdValue);
            return Unauthorized();
        }
        if (!_cobros.WebhookSecretConfigurado)
        {
            _log.LogDebug("[MP WEBHOOK] MP_WEBHOOK_SECRET no configurado — firma sin validar (modo compatible)");
        }

        if (eventType.Contains("payment", StringComparison.OrdinalIgnoreCase)
            && long.TryParse(dataIdValue, out var paymentId))
        {
            try
            {
                await _cobros.ProcesarPagoWebhookAsync(paymentId);
            }
            catch (Exception ex)
            {
                // Responde 200 igual (el pago ya está procesado en MP; el reconciliador lo recupera).
                _log.LogError(ex, "[MP WEBHOOK] Error procesando payment {PaymentId}", paymentId);
            }
        }
        return Ok();
    }
}
