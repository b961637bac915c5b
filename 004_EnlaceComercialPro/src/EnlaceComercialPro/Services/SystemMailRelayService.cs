/*
 * Sends e-mail by posting a JSON request to a remote relay URL read from configuration, with the
 * raw license envelope and the machine HWID from the license service. Both public methods hand
 * EnviarAsync a lambda that builds their payload. EnviarAsync checks the URL and the envelope
 * first, then serializes, posts and reports the result as a bool.
 */
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Services;

/// <summary>
/// No envía correo: le pide al System Mail Relay que lo mande, con el
/// envelope de licencia y el HWID del equipo.
///
/// Fail-soft: cualquier fallo se registra y devuelve false; nunca lanza.
/// </summary>
public class SystemMailRelayService : ISystemMailRelay
{
    private readonly IConfiguration _config;
    private readonly ILicenseService _license;
    private readonly IHttpClientFactory _httpFactory;
    private readonly ILogger<SystemMailRelayService> _logger;

    public SystemMailRelayService(
        IConfiguration config,
        ILicenseService license,
        IHttpClientFactory http,
        ILogger<SystemMailRelayService> logger)
    {
        _config = config;
        _license = license;
        _httpFactory = http;
        _logger = logger;
    }

    // Contrato del relay: { tipo, envelope, hwid, toEmail, resetUrl, nombre }.
    public Task<bool> EnviarResetAsync(string toEmail, string resetUrl, string? nombre)
        => EnviarAsync(
            env => new
            {
                tipo = "reset_password",
                envelope = env,
                hwid = _license.GetHWID(),
                toEmail,
                resetUrl,
                nombre = nombre ?? ""
            },
            toEmail, "reset_password");

    /// <summary>
    /// Null subject, HTML or text become empty strings, so the relay always receives every key.
    /// </summary>
    public Task<bool> EnviarCorreoAsync(string toEmail, string subject, string htmlBody, string? textBody = null)
        => EnviarAsync(
            env => new
            {
                tipo = "generico",
                envelope = env,
                hwid = _license.GetHWID(),
                toEmail,
                subject = subject ?? "",
                html = htmlBody ?? "",
                text = textBody ?? ""
            },
            toEmail, "generico");

    /// <summary>
    /// buildPayload is called only after the envelope is known to be non-blank; label only tags the
    /// log lines.
    /// </summary>
    private async Task<bool> EnviarAsync(Func<string, object> buildPayload, string toEmail, string label)
    {
        // La URL se lee en cada llamada, no al construir el singleton.
        var mailUrl = _config["Sucursal:URL_SYSTEM_MAIL_RELAY"] ?? "";
        // A blank URL or envelope returns false before the try, without logging anything.
        if (string.IsNullOrWhiteSpace(mailUrl))
            return false;

        var env = _license.GetRawLicenseEnvelope();
        if (string.IsNullOrWhiteSpace(env))
            return false;

        try
        {
            var jsonPayload = JsonSerializer.Serialize(buildPayload(env));
            var client = _httpFactory.CreateClient();
            // The timeout is set on the client the factory returns for this call; a request that
            // runs past 10 seconds ends as a caught exception and returns false.
            client.Timeout = TimeSpan.FromSeconds(10);

            using var content = new StringContent(jsonPayload, Encoding.UTF8, "application/json");
            using var response = await client.PostAsync(mailUrl, content);
            // Any 2xx status counts as sent; the response body is never read.
            if (response.IsSuccessStatusCode)
            {
                _logger.LogInformation("[MAIL-RELAY/OK] {Label} → {Email}", label, toEmail);
                return true;
            }
            // Error logs carry the status code and label but not the recipient.
            _logger.LogWarning("[MAIL-RELAY/ERROR] {Label} → HTTP {Code}", label, (int)response.StatusCode);
            return false;
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[MAIL-RELAY/EXCEPCION] {Label}", label);
            return false;
        }
    }
}
