/*
 * Receives the webhook whose messages go to the AI reply service. A GET completes the subscribe
 * handshake by echoing the challenge when the mode and token match. A POST reads the raw body once
 * and checks its HMAC-SHA256 signature against the configured app secret. It then appends the body
 * to a log file, parses it as JSON and passes the root element to IWhatsAppAIService. Verification
 * comes first, so a payload that fails it is neither logged nor processed.
 */
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// Webhook dedicado a las respuestas con IA. Separado de WhatsAppController.
/// </summary>
[Route("api/whatsapp-ai")]
[ApiController]
public class WhatsAppAIController : ControllerBase
{
    private readonly IConfiguration _config;
    private readonly ILogger<WhatsAppAIController> _logger;
    private readonly IWhatsAppAIService _waService;

    public WhatsAppAIController(IConfiguration config, ILogger<WhatsAppAIController> logger, IWhatsAppAIService waService)
    {
        _config = config;
        _logger = logger;
        _waService = waService;
    }

    /// <summary>
    /// Verifica el Webhook para que Meta lo acepte (usa su propio VerifyToken).
    /// </summary>
    [HttpGet("webhook")]
    public IActionResult VerifyWebhook(
        [FromQuery(Name = "hub.mode")] string mode,
        [FromQuery(Name = "hub.challenge")] string challenge,
        [FromQuery(Name = "hub.verify_token")] string verifyToken)
    {
        // The token comes from the WhatsApp:VerifyToken key, a different path from the AppSettings
        // section that holds the app secret below.
        string myVerifyToken = _config["WhatsApp:VerifyToken"] ?? "YOUR_VERIFY_TOKEN";

        // Both conditions must hold, and any other mode or token gets 401.
        if (mode == "subscribe" && verifyToken == myVerifyToken)
        {
            _logger.LogInformation("Webhook de WhatsApp (AI) verificado con éxito.");
            // Echoing the challenge unchanged is what completes the handshake.
            return Ok(challenge);
        }

        return Unauthorized();
    }

    /// <summary>
    /// Recibe mensajes y los entrega al servicio de IA.
    /// </summary>
    [HttpPost("webhook")]
    public async Task<IActionResult> ReceiveMessage()
    {
        try
        {
            using (var reader = new StreamReader(Request.Body))
            {
                // The body is read into one string, which then feeds the signature check, the log
                // file and the JSON parser.
                var body = await reader.ReadToEndAsync();

                // Verificar firma HMAC SHA-256 de Meta (X-Hub-Signature-256).
                string appSecret = _config["AppSettings:WhatsApp:AppSecret"] ?? "";
                string sigHeader = Request.Headers["X-Hub-Signature-256"].ToString();
                // When the app secret is empty or missing, the else branch rejects the request, so
                // nothing reaches the service without a signature check.
                if (!string.IsNullOrEmpty(appSecret))
                {
                    if (string.IsNullOrEmpty(sigHeader) || !sigHeader.StartsWith("sha256=", StringComparison.OrdinalIgnoreCase))
                    {
                        _logger.LogWarning("[WhatsApp AI] Webhook rechazado: falta X-Hub-Signature-256.");
                        return Unauthorized();
                    }
                    // Strips the seven-character "sha256=" prefix, so "sha256=9f3a…" leaves
                    // "9f3a…" to be decoded into bytes.
                    string providedHex = sigHeader.Substring("sha256=".Length).Trim();
                    byte[] provided;
                    // FromHexString throws on an odd length or a non-hex character, and that
                    // exception becomes a 401.
                    try { provided = Convert.FromHexString(providedHex); }
                    catch { _logger.LogWarning("[WhatsApp AI] Webhook rechazado: firma malformada."); return Unauthorized(); }

                    using var hmac = new System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(appSecret));
                    // The MAC is taken over the UTF-8 bytes of the decoded string, not over the
                    // raw stream bytes.
                    var computed = hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(body));

                    // FixedTimeEquals returns false when the lengths differ, so an empty or
                    // truncated hex value is rejected just like a wrong one.
                    if (!System.Security.Cryptography.CryptographicOperations.FixedTimeEquals(provided, computed))
                    {
                        _logger.LogWarning("[WhatsApp AI] Webhook rechazado: firma HMAC invalida.");
                        return Unauthorized();
                    }
                }
                else
                {
                    _logger.LogWarning("[WhatsApp AI] AppSettings:WhatsApp:AppSecret NO configurado — webhook rechazado.");
                    return Unauthorized();
                }

                // Any I/O failure here is swallowed so that logging never blocks handling. Entries
                // go to whatsapp_ai_log.txt, which is kept apart from the other controller's log.
                try {
                    string logDir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro_Data", "logs");
                    System.IO.Directory.CreateDirectory(logDir);
                    string logFile = System.IO.Path.Combine(logDir, "whatsapp_ai_log.txt");
                    System.IO.File.AppendAllText(logFile, $"\n\n========================\n[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] RECIBIDO DESDE META (AI):\n{body}\n");
                } catch { }

                using var doc = System.Text.Json.JsonDocument.Parse(body);
                // The service is awaited inside the JsonDocument's scope because RootElement
                // becomes unusable once the document is disposed.
                await _waService.HandleIncomingWebHookAsync(doc.RootElement);
                
                return Ok(new { success = true });
            }
        }
        catch (Exception ex)
        {
            // Only the exception message is logged. JSON parse errors and service failures end
            // here and still return 200 with no body.
            _logger.LogError("Error procesando mensaje de WhatsApp (AI): " + ex.Message);
            return Ok();
        }
    }
}
