/*
 * LogSystemError: the name some actions use for RegistroErrores.RegistrarError. Written from its
 * callers.
 */
namespace EnlaceComercialPro;

public static class RegistroErroresSistema
{
    public static void LogSystemError(this HttpContext context, Exception ex, string area, string accion)
        => context.RegistrarError(ex, area, accion);
}
