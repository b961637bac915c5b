/*
 * What an action does with an exception it catches: log it with its area and action
 * (RegistroErrores), and answer the caller a generic message.
 */
namespace EnlaceComercialPro;

public static class AuditoriaHelper
{
    public const string MensajeErrorInterno = "Ocurrió un error interno. Intente de nuevo más tarde.";

    public static void RegistrarExcepcion(HttpContext context, Exception ex, string area, string accion)
        => context.RegistrarError(ex, area, accion);
}
