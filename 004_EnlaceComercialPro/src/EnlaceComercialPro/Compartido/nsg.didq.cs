/*
 * Piece of nsg while nsg.4.cs is out of the build: didq copied from nsg.4.cs. Delete this file
 * when nsg.4.cs comes in.
 */
internal static partial class nsg
{
    internal static void didq(Microsoft.Extensions.Logging.ILogger a, System.Exception b, string c, object[] d, int e) { switch (e) { case 0: Microsoft.Extensions.Logging.LoggerExtensions.LogWarning(a, b, c, d); break; case 1: Microsoft.Extensions.Logging.LoggerExtensions.LogCritical(a, b, c, d); break; case 2: Microsoft.Extensions.Logging.LoggerExtensions.LogDebug(a, b, c, d); break; case 3: Microsoft.Extensions.Logging.LoggerExtensions.LogError(a, b, c, d); break; default: Microsoft.Extensions.Logging.LoggerExtensions.LogWarning(a, b, c, d); break; } }
}
