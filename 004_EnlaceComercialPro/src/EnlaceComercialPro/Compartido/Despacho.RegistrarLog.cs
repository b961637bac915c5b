/*
 * Piece of Despacho moved out of Despacho.Sistema.cs (cut there, one member per file): RegistrarLog, needed by
 * WhatsAppRelayClient.
 */
internal static partial class Despacho
{
    /// <summary>
    /// Log levels: 0 and unlisted are Warning, 1 Information, 2 Debug, 3 Critical and 4 Error. This
    /// numbering differs from the overload that also takes an exception, where Error is 3. The
    /// object array fills the template's placeholders in order.
    /// </summary>
    internal static void RegistrarLog(Microsoft.Extensions.Logging.ILogger a, string b, object[] c, int d) { switch (d) { case 0: Microsoft.Extensions.Logging.LoggerExtensions.LogWarning(a, b, c); break; case 1: Microsoft.Extensions.Logging.LoggerExtensions.LogInformation(a, b, c); break; case 2: Microsoft.Extensions.Logging.LoggerExtensions.LogDebug(a, b, c); break; case 3: Microsoft.Extensions.Logging.LoggerExtensions.LogCritical(a, b, c); break; case 4: Microsoft.Extensions.Logging.LoggerExtensions.LogError(a, b, c); break; default: Microsoft.Extensions.Logging.LoggerExtensions.LogWarning(a, b, c); break; } }
}
