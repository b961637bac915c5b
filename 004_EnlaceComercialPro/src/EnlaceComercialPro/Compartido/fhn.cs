/*
 * Compile-only stand-in for the hidden-name class fhn (used by Despacho.TextoDeEntorno, selector 1), written from
 * that call. What amux answers is not in the source: it answers "".
 */
internal static class fhn
{
    internal static string amux() => "";
}
