/*
 * Logs exceptions that a catch block has chosen to swallow, at Error through Registrar or Warning
 * through Advertir. Both go to Anyf, which gets the logger factory from the request's services and
 * writes under the category "Enlace.{origen}". Each entry carries the calling method's name, the
 * HTTP method and the path. With no context or no registered factory nothing is written.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System;
using System.Runtime.CompilerServices;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Logging compartido para los catch que toleran un fallo.
/// El catch sigue "perdonando" (el usuario nunca ve un 500 por culpa de ese fallo),
/// pero deja la pista en el log en vez de desaparecer.
///
/// El ILoggerFactory sale del DI de la petición, sin congelar un logger estático al arrancar.
/// </summary>
public static class ErrLog
{
    /// <summary>
    /// The compiler fills accion with the calling member's name, so a catch inside Guardar logs
    /// Guardar unless the caller passes a value.
    /// </summary>
    public static void Registrar(HttpContext? ctx, Exception ex, string origen,
        [CallerMemberName] string accion = "")
        => Anyf(ctx, ex, origen, accion, LogLevel.Error);

    public static void Advertir(HttpContext? ctx, Exception ex, string origen,
        [CallerMemberName] string accion = "")
        => Anyf(ctx, ex, origen, accion, LogLevel.Warning);

    private static void Anyf(HttpContext? ctx, Exception ex, string origen,
        string accion, LogLevel nivel)
    {
        try
        {
            var f = ctx?.RequestServices?.GetService<ILoggerFactory>();
            if (f is null) return;
            // The four trailing arguments fill the template's placeholders in order, so providers
            // that keep structured state get Origen, Accion, Metodo and Ruta as named values.
            f.CreateLogger($"Enlace.{origen}").Log(nivel, ex,
                "Fallo tolerado en {Origen}.{Accion} ({Metodo} {Ruta}). La operación principal no se ve afectada.",
                origen, accion, ctx?.Request?.Method, ctx?.Request?.Path.Value);
        }
        catch
        {
            // Si el propio logging falla no puede cambiar el comportamiento: el catch de
            // origen ya había decidido perdonar, y seguimos en ese camino.
        }
    }
}
