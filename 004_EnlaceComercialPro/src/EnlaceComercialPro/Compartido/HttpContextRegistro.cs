/*
 * The request-scoped helpers the API controllers call on HttpContext / User, written from those
 * callers: LogError writes the exception with the route tag to the program's log, and
 * ObtenerClienteId reads the caller's customer id from the "ClienteId" claim (ClienteClaims).
 */
using System;
using System.Security.Claims;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.ExtensionMethods;

public static class HttpContextRegistro
{
    public static void LogError(this HttpContext ctx, Exception ex, string origen, string mensaje)
    {
        var logger = ctx.RequestServices?.GetService<ILoggerFactory>()?.CreateLogger(origen);
        logger?.LogError(ex, "{Origen} {Mensaje} ({TraceId})", origen, mensaje, ctx.TraceIdentifier);
    }

    public static long? ObtenerClienteId(this ClaimsPrincipal? user) => user.GetClienteId();
}
