/*
 * Piece of Despacho written from its callers (CuentaServicio), found in no Despacho file: joins an audit or
 * message text with its detail.
 */
internal static partial class Despacho
{
    internal static string ConcatenarTexto(string a, string? b, int c) => c switch { _ => a + b };
}
