/*
 * Compile-only stand-in for MaestraReglas (used by Despacho.ConstanteEntera, selector 1): the value of
 * ExpectedToken is not in the source, so it answers 0.
 */
internal static class MaestraReglas
{
    internal const int ExpectedToken = 0;
}
