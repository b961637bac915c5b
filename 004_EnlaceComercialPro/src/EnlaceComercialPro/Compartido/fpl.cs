/*
 * Compile-only stand-in for the hidden-name class fpl (used by Despacho.ReglaTexto, selector 8). What apls
 * checks is not in the source: it answers false.
 */
internal static class fpl
{
    internal static bool apls(string? a) => false;

    // Despacho.DispatchString selectors 12 and 26: what aplr and aplq make of the text is not in the source; they answer "".
    internal static string aplr(string a) => "";

    internal static string aplq(string a) => "";
}
