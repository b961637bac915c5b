/*
 * Compile-only stand-in for the hidden-name class fig (used by Despacho.LargoOcultoFig). What amyi computes is not
 * in the source: it answers 0.
 */
internal static class fig
{
    internal static long amyi(string a, string b, string c, int d) => 0;

    // Despacho.DispatchString selector 32: what amyk makes of the text is not in the source either; it answers "".
    internal static string amyk(string a) => "";
}
