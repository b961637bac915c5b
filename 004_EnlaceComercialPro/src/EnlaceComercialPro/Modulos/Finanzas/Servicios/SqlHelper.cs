/*
 * Reads a column of a dynamic row as text: null and DBNull give null, anything else its string.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

internal static class SqlHelper
{
    internal static string? Str(object? valor) => valor is null or DBNull ? null : Convert.ToString(valor, System.Globalization.CultureInfo.InvariantCulture);
}
