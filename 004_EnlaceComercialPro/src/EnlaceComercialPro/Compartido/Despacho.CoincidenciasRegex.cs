/*
 * Piece of Despacho written from its callers (ClasificadorOpinionFiscal), found in no Despacho file: every
 * match of a pattern in a text.
 */
internal static partial class Despacho
{
    internal static System.Text.RegularExpressions.MatchCollection CoincidenciasRegex(string texto, string patron, int selector)
        => System.Text.RegularExpressions.Regex.Matches(texto, patron);
}
