/*
 * InsertarRegistroError, written from its callers (ProductosSDKController.PreciosMasivo.cs): logs an exception an
 * action caught, with its module and message, through the program's RegistroErrores.
 */
using EnlaceComercialPro;

namespace EnlaceSuite.Shared.Logging;

public static class RegistroErroresExtensions
{
    public static void InsertarRegistroError(this HttpContext context, Exception ex, string modulo, string mensaje)
        => context.RegistrarError(ex, modulo, mensaje);
}
