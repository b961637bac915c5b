/*
 * Error recording of the plug-in's product actions, written from its callers: the request's
 * logger through RegistroErrores.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ControllerSdkHelpers
{
    public static void RegistrarError(HttpContext context, Exception ex, string area, string accion) =>
        RegistroErrores.RegistrarError(context, ex, area, accion);
}
