/*
 * Piece of nsg written from its callers (ClasificadorOpinionFiscal), found in no nsg file: every
 * match of a pattern in a text.
 */
internal static partial class nsg
{
    internal static System.Text.RegularExpressions.MatchCollection dihb(string texto, string patron, int selector)
        => System.Text.RegularExpressions.Regex.Matches(texto, patron);
}
