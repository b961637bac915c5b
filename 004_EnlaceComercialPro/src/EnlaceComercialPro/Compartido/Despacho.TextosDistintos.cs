/*
 * Piece of Despacho written from its callers (CuentaServicio), found in no Despacho file: true when the two
 * texts differ (a new password and its confirmation; a user name and the reserved one).
 */
internal static partial class Despacho
{
    internal static bool TextosDistintos(string? a, string? b, int c) => c switch { _ => !string.Equals(a, b, System.StringComparison.Ordinal) };
}
