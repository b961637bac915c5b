/*
 * Logs a request's failure (FacturasSDKController.PolizaSdk.cs), written from that caller: the exception with
 * the origin, the message and the request's method and path, through the request's logger factory
 * under the origin as category; nothing is logged outside a request.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services;

public static class LogHelper
{
    public static void LogError(HttpContext? ctx, Exception ex, string origen, string mensaje)
    {
        var fabrica = ctx?.RequestServices?.GetService<ILoggerFactory>();
        if (fabrica is null) return;
        fabrica.CreateLogger(origen).LogError(ex, "{Origen}: {Mensaje} ({Metodo} {Ruta})",
            origen, mensaje, ctx!.Request.Method, ctx.Request.Path.Value);
    }
}
