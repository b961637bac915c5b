/*
 * The request-error log the API controllers call as LogService.LogError(HttpContext, ...), written
 * from those callers; it writes through HttpContextRegistro.LogError.
 */
using System;
using Microsoft.AspNetCore.Http;
using EnlaceComercialPro.ExtensionMethods;

namespace EnlaceComercialPro;

public static class LogService
{
    public static void LogError(HttpContext ctx, Exception ex, string origen, string mensaje)
        => ctx.LogError(ex, origen, mensaje);
}
