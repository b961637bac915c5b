/*
 * Short log calls that CartaPorteController.Ubicaciones makes (_logger.Trace, _logger.Error), written from
 * that caller over the standard ILogger levels.
 */
namespace EnlaceComercialPro.Modulos.Tms.Servicios;

internal static class RegistroExtensiones
{
    internal static void Trace(this ILogger logger, string mensaje, params object?[] args) => logger.LogTrace(mensaje, args);

    internal static void Error(this ILogger logger, Exception ex, string mensaje, params object?[] args) => logger.LogError(ex, mensaje, args);
}
