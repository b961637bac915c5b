/*
 * Piece of Despacho written from its callers (ResguardoBase), found in no Despacho file: a value converted to
 * text with the given format provider ("" for DBNull, null for null).
 */
internal static partial class Despacho
{
    internal static string? TextoDeObjetoConFormato(object? a, System.IFormatProvider b, int c) => c switch { _ => System.Convert.ToString(a, b) };
}
