/*
 * The error log a service writes to outside a request (PushService): one line on standard error
 * with the UTC time and where it happened. Written from its callers.
 */
namespace EnlaceSuite.Shared.Logs;

public static class LogControlador
{
    public static void Error(string origen, string detalle)
        => Console.Error.WriteLine($"{DateTime.UtcNow:O} [{origen}] {detalle}");
}
