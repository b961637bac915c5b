/*
 * Masks secrets in free text by running a fixed chain of regex replacements in order: tokens,
 * credential headers, long digit runs, dashed nine-digit numbers, marked identifier values and a
 * trailing device id. SafeMessage feeds an exception's message through the same Redact chain.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services.Security;

/// <summary>
/// Central scrubber for sensitive values before they reach a log line or an API response body.
/// Pure functions, no DI.
/// </summary>
public static class SecretRedactor
{
    private static readonly Regex JwtPattern = new(
        @"eyJ[A-Za-z0-9_-]*\.[A-Za-z0-9_-]*\.[A-Za-z0-9_-]*",
        RegexOptions.Compiled | RegexOptions.CultureInvariant);

    // Captures the header name so the replacement keeps it (redact VALUE only) and the logged bundle
    // stays diagnosable — e.g. "Authorization: Bearer <redacted>".
    private static readonly Regex HeaderPattern = new(
        @"((?:Authorization|Remitente-Token|Cookie)\s*:\s*)[^\r\n]+",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    /// <summary>
    /// Matches 14 to 19 digits, each optionally followed by one space or hyphen; the lookarounds
    /// stop a match that starts or ends beside another digit.
    /// </summary>
    private static readonly Regex CardPattern = new(
        @"(?<!\d)(?<d>(?:\d[ -]?){13,18}\d)(?!\d)",
        RegexOptions.Compiled);

    private static readonly Regex SsnPattern = new(
        @"(?<!\d)\d{3}-\d{2}-\d{4}(?!\d)",
        RegexOptions.Compiled);

    /// <summary>
    /// Without Multiline, $ only matches at the end of the input or before a final newline, so only
    /// a device_id= whose value runs to the end is replaced.
    /// </summary>
    private static readonly Regex DeviceIdPattern = new(
        @"(?<m>device_id=)(?<v>.*)(?<t>$)",
        RegexOptions.Compiled);

    /// <summary>
    /// Needs a closing pipe: the marker, four characters, then the shortest run up to the first |;
    /// without a pipe nothing matches.
    /// </summary>
    private static readonly Regex IndirectPattern = new(
        @"(?<m>-codigo=|-nombre=|-descripcion=)(?<v>.{4})(?<t>.*?)(?<e>\|)",
        RegexOptions.Compiled);

    /// <summary>
    /// Scrubs JWTs, credential headers, card-number-shaped and Social-Security-number-shaped digit runs,
    /// identifier values and device ids out of <paramref name="input"/>. Returns the string unchanged when
    /// it is null/empty so callers do not have to pre-check.
    /// </summary>
    public static string Redact(string? input)
    {
        if (string.IsNullOrEmpty(input))
        {
            // A null input comes back as an empty string, not null.
            return input ?? string.Empty;
        }

        var result = JwtPattern.Replace(input, _ => "[jwt redactado]");

        // Credential-bearing headers: redacts only the value; the header name is kept.
        result = HeaderPattern.Replace(result, m => $"{m.Groups[1].Value}[header redactado]");

        // Example: "1234567890123456" is 16 characters long, so it becomes card:[REDACTED]:12.
        result = CardPattern.Replace(
            result,
            m => $"card:[REDACTED]:{m.Length - 4}");

        result = SsnPattern.Replace(
            result,
            m => $"card:[REDACTED]:{m.Length - 5}");

        // Keeps the first 4 chars of the match and the total length erased.
        result = IndirectPattern.Replace(
            result,
            m => $"{m.Value.Substring(0, 4)}:[REDACTED]:{m.Length}");

        result = DeviceIdPattern.Replace(
            result,
            m => $"{m.Value.Substring(0, 4)}scheme:[REDACTED]:{m.Length}");

        return result;
    }

    /// <summary>
    /// Redacts the exception's message so the scrubber is applied to exception text before
    /// logging, without ever forwarding the stack trace. Null-safe.
    /// </summary>
    public static string SafeMessage(Exception? ex) =>
        ex is null ? string.Empty : Redact(ex.Message);
}
