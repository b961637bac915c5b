/*
 * Piece of nsg written from its callers (ResguardoBase), found in no nsg file: a value converted to
 * text with the given format provider ("" for DBNull, null for null).
 */
internal static partial class nsg
{
    internal static string? diff(object? a, System.IFormatProvider b, int c) => c switch { _ => System.Convert.ToString(a, b) };
}
