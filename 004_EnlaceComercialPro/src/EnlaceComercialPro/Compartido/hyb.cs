/*
 * Compile-only stand-in for the hidden-name class hyb (used by Despacho.EnteroDeTexto, selector 4). What bjzp
 * reads from the text is not in the source: it answers 0.
 */
internal static class hyb
{
    internal static int bjzp(string a) => 0;

    // Despacho.DispatchString selector 156: what bjzn makes of the text is not in the source; it answers "".
    internal static string bjzn(string a) => "";
}
