/*
 * Receives the webhook for the plain WhatsApp service. It follows the same handshake, signature
 * check, logging and dispatch sequence as the AI webhook, but it hands the parsed payload to
 * IWhatsAppService. AllowAnonymous on the class and on each action exempts both endpoints from
 * authorization policies. Because of that, the verify token and the HMAC signature are the checks
 * shown guarding them. The raw body is read once and reused for verification, the log file and
 * parsing.
 */
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services;
using System.Text.Json;

namespace EnlaceComercialPro.Controllers;

[Route("api/whatsapp")]
[ApiController]
[Microsoft.AspNetCore.Authorization.AllowAnonymous]
public class WhatsAppController : ControllerBase
{
    private readonly IConfiguration _config;
    private readonly ILogger<WhatsAppController> _logger;
    private readonly IWhatsAppService _waService;

    public WhatsAppController(IConfiguration config, ILogger<WhatsAppController> logger, IWhatsAppService waService)
    {
        _config = config;
        _logger = logger;
        _waService = waService;
    }

    /// <summary>
    /// Verifica el Webhook para que Meta lo acepte (usa su propio VerifyToken hardcoded).
    /// </summary>
    [HttpGet("webhook")]
    [Microsoft.AspNetCore.Authorization.AllowAnonymous]
    public IActionResult VerifyWebhook(
        [FromQuery(Name = "hub.mode")] string mode,
        [FromQuery(Name = "hub.challenge")] string challenge,
        [FromQuery(Name = "hub.verify_token")] string verifyToken)
    {
        // The expected token is a fixed literal rather than a configuration value, so changing it
        // requires changing the code.
        string myVerifyToken = "YOUR_VERIFY_TOKEN";

        // The mode must be exactly "subscribe" and the token must match, otherwise the caller gets
        // 401.
        if (mode == "subscribe" && verifyToken == myVerifyToken)
        {
            _logger.LogInformation("Webhook de WhatsApp verificado con éxito.");
            return Ok(challenge);
        }

        return Unauthorized();
    }

    /// <summary>
    /// Recibe los mensajes entrantes de WhatsApp.
    /// </summary>
    [HttpPost("webhook")]
    [Microsoft.AspNetCore.Authorization.AllowAnonymous]
    public async Task<IActionResult> ReceiveMessage()
    {
        try
        {
            using (var reader = new StreamReader(Request.Body))
            {
                // This string is the single source for the HMAC check, the log entry and
                // JsonDocument.Parse.
                var body = await reader.ReadToEndAsync();

                // 0. Verificar firma HMAC SHA-256 de Meta (X-Hub-Signature-256).
                string appSecret = _config["AppSettings:WhatsApp:AppSecret"] ?? "";
                string sigHeader = Request.Headers["X-Hub-Signature-256"].ToString();
                // An empty or absent secret falls to the else branch and is refused, so a body is
                // never accepted unverified.
                if (!string.IsNullOrEmpty(appSecret))
                {
                    if (string.IsNullOrEmpty(sigHeader) || !sigHeader.StartsWith("sha256=", StringComparison.OrdinalIgnoreCase))
                    {
                        _logger.LogWarning("[WhatsApp] Webhook rechazado: falta X-Hub-Signature-256.");
                        return Unauthorized();
                    }
                    // For example, "sha256=AB01" becomes "AB01", which decodes to two bytes and
                    // then fails the comparison against the 32-byte hash.
                    string providedHex = sigHeader.Substring("sha256=".Length).Trim();
                    byte[] provided;
                    // Malformed hex throws, which is reported as a bad signature instead of
                    // reaching the outer catch.
                    try { provided = Convert.FromHexString(providedHex); }
                    catch { _logger.LogWarning("[WhatsApp] Webhook rechazado: firma malformada."); return Unauthorized(); }

                    using var hmac = new System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(appSecret));
                    // The hash covers the UTF-8 re-encoding of the body string. Signing and
                    // verifying therefore agree only when that re-encoding reproduces the signed
                    // bytes.
                    var computed = hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(body));

                    // A constant-time compare avoids revealing through timing how many leading
                    // bytes matched.
                    if (!System.Security.Cryptography.CryptographicOperations.FixedTimeEquals(provided, computed))
                    {
                        _logger.LogWarning("[WhatsApp] Webhook rechazado: firma HMAC invalida (posible spoof).");
                        return Unauthorized();
                    }
                }
                else
                {
                    _logger.LogWarning("[WhatsApp] AppSettings:WhatsApp:AppSecret NO configurado — webhook rechazado, no se puede verificar firma. Configurar urgente.");
                    return Unauthorized();
                }

                // 1. Guardar Log en CommonApplicationData. Como corre como Windows Service
                //    como SYSTEM, GetCurrentDirectory() cae a System32 que es read-only.
                try {
                    // The folder is machine-wide, and CreateDirectory does nothing when it already
                    // exists, so each request can call it.
                    string logDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro_Data", "logs");
                    Directory.CreateDirectory(logDir);
                    string logFile = Path.Combine(logDir, "whatsapp_log.txt");
                    // Each request appends a separator, a local timestamp and the full body to
                    // whatsapp_log.txt.
                    System.IO.File.AppendAllText(logFile, $"\n\n========================\n[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] RECIBIDO DESDE META:\n{body}\n");
                } catch { }

                // 2. Usar el motor JSON de C#
                using var doc = JsonDocument.Parse(body);
                // This call is awaited before the using scope ends, because the JsonElement
                // becomes invalid once the document is disposed.
                await _waService.HandleIncomingWebHookAsync(doc.RootElement);
                
                return Ok(new { success = true });
            }
        }
        catch (Exception ex)
        {
            // Only ex.Message is recorded, so the stack trace and inner exceptions are not logged.
            _logger.LogError("Error procesando mensaje de WhatsApp: " + ex.Message);
            return Ok(); // Retornamos OK a meta para no reintentar
        }
    }
}
