/*
 * RegistrarErrorEnvioCodigo: logs an exception an action caught, with the route or method it
 * happened in and, when given, the message. Written from its callers (module SystemController);
 * it goes through the program's RegistroErrores.
 */
namespace EnlaceComercialPro;

public static class RegistroErrorEnvioCodigo
{
    public static void RegistrarErrorEnvioCodigo(this HttpContext context, Exception ex, string origen, string? mensaje = null)
        => context.RegistrarError(ex, origen, mensaje ?? origen);
}
