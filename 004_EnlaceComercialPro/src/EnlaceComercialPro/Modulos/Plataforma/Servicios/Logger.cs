/*
 * Written from AccesoRemotoController: Logger.Error writes an action's exception to the log of the
 * request's container, under the controller's name, with the message the caller answers with.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

internal static class Logger
{
    internal static void Error(HttpContext ctx, Exception ex, string origen, string defaultMensaje)
        => ctx.RequestServices.GetService<ILoggerFactory>()?.CreateLogger(origen)
              .LogError(ex, "{Mensaje} ({Metodo} {Ruta})", defaultMensaje, ctx.Request.Method, ctx.Request.Path.Value);
}
