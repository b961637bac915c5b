/*
 * String comparison the callers write as an extension: ordinal, ignoring case.
 */
namespace EnlaceComercialPro;

public static class TextoExtensiones
{
    public static bool EqualsIgnoreCase(this string? a, string? b)
        => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
}
