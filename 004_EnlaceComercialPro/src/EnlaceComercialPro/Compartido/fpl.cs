/*
 * Compile-only stand-in for the hidden-name class fpl (used by nsg.dhzi, selector 8). What apls
 * checks is not in the source: it answers false.
 */
internal static class fpl
{
    internal static bool apls(string? a) => false;
}
