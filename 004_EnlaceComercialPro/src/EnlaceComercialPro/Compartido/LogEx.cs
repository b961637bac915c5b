/*
 * HttpContext.LogEx: logs an exception caught by an action with the controller and action it
 * happened in. Written from its caller (Ventas PedidosController); it goes through the program's
 * RegistroErrores, as ErrorReporter does.
 */
namespace EnlaceComercialPro;

public static class HttpContextLogEx
{
    public static void LogEx(this HttpContext context, Exception ex, string controlador, string accion)
        => context.RegistrarError(ex, controlador, accion);
}
