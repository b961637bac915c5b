/*
 * Logs a warning for a failure that must not stop the caller (ActualizacionesController); if the
 * logger itself fails, the message goes to standard error. Written from its caller.
 */
namespace EnlaceComercialPro;

public static class RegistroSanitizado
{
    public static void AvisarConFallback(ILogger log, Exception ex, string mensaje, params object?[] args)
    {
        try { log.LogWarning(ex, mensaje, args); }
        catch { Console.Error.WriteLine($"{mensaje} {ex.GetType().Name}"); }
    }
}
