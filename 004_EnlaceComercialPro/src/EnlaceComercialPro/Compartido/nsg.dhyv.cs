/*
 * Piece of nsg written from its callers (CuentaServicio), found in no nsg file: joins an audit or
 * message text with its detail.
 */
internal static partial class nsg
{
    internal static string dhyv(string a, string? b, int c) => c switch { _ => a + b };
}
