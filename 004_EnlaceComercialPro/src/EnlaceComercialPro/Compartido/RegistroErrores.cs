/*
 * Logs an exception caught by an action with the area and action it happened in, through the
 * request's logger. Written from its callers.
 */
namespace EnlaceComercialPro;

public static class RegistroErrores
{
    public static void RegistrarError(this HttpContext context, Exception ex, string area, string accion)
        => context.RequestServices.GetService<ILoggerFactory>()?.CreateLogger(area)
            .LogError(ex, "[{Area}] {Accion} {Metodo} {Ruta}", area, accion, context.Request.Method, context.Request.Path);
}
