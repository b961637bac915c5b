/*
 * Logs an exception caught by an action with the controller and action it happened in. Written from
 * its caller (CumplimientoFiscalController); it goes through the program's RegistroErrores.
 */
namespace EnlaceComercialPro;

public static class ErrorReporter
{
    public static void Reportar(HttpContext? context, Exception ex, string controlador, string accion)
        => context?.RegistrarError(ex, controlador, accion);
}
