#nullable enable
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services.Security;

/// <summary>
/// Utility service to redact sensitive information from logs and messages.
/// Scans for patterns that look like tokens, passwords, or secrets and replaces them with [REDACTED].
/// </summary>
public static class SecretRedactor
{
    private static readonly Regex _bearerToken   = new(@"Bearer\s+[A-Za-z0-9\-._~+/]{16,}={0,2}", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    private static readonly Regex _pwdInConnStr  = new(@"(Password|Pwd|User\s*Id|UID)\s*=\s*[^;""'\s]+", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    private static readonly Regex _encPrefixed   = new(@"ENC\d?:[A-Za-z0-9+/=]{8,}", RegexOptions.Compiled);
    private static readonly Regex _ecp1Prefixed  = new(@"ECP1:[A-Za-z0-9+/=]{8,}", RegexOptions.Compiled);
    // Base64 ≥ 32 chars: ensure not preceded by letter/digit (avoid matching inside ENC: etc.)
    private static readonly Regex _base64Long    = new(@"(?<![A-Za-z0-9+/])[A-Za-z0-9+/]{32,}={0,2}", RegexOptions.Compiled);
    // Hex ≥ 32 chars: ensure not preceded by alphanumeric
    private static readonly Regex _hexLong       = new(@"(?<![A-Za-z0-9])[0-9a-fA-F]{32,}", RegexOptions.Compiled);

    /// <summary>
    /// Redacts known secret patterns from input string.
    /// </summary>
    /// <param name="input">Raw message possibly containing secrets</param>
    /// <returns>Message with secrets replaced by [REDACTED]</returns>
    public static string Redact(string? input)
    {
        // Null returns an empty string; an empty input is returned as is.
        if (string.IsNullOrEmpty(input)) return input ?? string.Empty;

        string redacted = input;
        // Only tokens of 16 or more characters after "Bearer" are masked; shorter ones pass
        // through unchanged.
        redacted = _bearerToken.Replace(redacted, m => "Bearer [REDACTED-TOKEN]");
        // Keeps the key as written and masks only the value. For example, "Pwd=abc;" becomes
        // "Pwd=[REDACTED];". User Id is masked the same way.
        redacted = _pwdInConnStr.Replace(redacted, m => $"{m.Groups[1].Value}=[REDACTED]");
        // Prefixed values are replaced before the generic Base64 pass, so they keep their own
        // label.
        redacted = _encPrefixed.Replace(redacted, m => $"ENC:[REDACTED-{m.Length - 4}B]");
        redacted = _ecp1Prefixed.Replace(redacted, m => $"ECP1:[REDACTED-{m.Length - 5}B]");
        // Hex runs before Base64 because hex characters are a subset of Base64. The other order
        // would label long hex strings B64. The first 4 characters stay visible.
        redacted = _hexLong.Replace(redacted, m => m.Value[..4] + $"...[REDACTED-HEX-{m.Length}B]");
        redacted = _base64Long.Replace(redacted, m => m.Value[..4] + $"...[REDACTED-B64-{m.Length}B]");
        return redacted;
    }

    /// <summary>
    /// Safely extracts inner message from exception, redacting any secrets.
    /// </summary>
    public static string SafeMessage(Exception ex) => Redact(ex?.Message);
}
