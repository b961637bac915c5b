/*
 * Logs an exception caught by an action, with where it happened and the data of the request.
 * Written from its caller (EstudioController), which names this namespace.
 */
namespace EnlaceComercialPro.Web.Controllers;

public static class ErrorReporter
{
    public static void Log(ILogger log, Exception ex, string donde, params object?[] datos)
        => log.LogError(ex, "Error en {Donde} {Datos}", donde, string.Join(", ", datos.Select(d => d?.ToString() ?? "")));
}
