/*
 * Compile-only stand-in for the hidden message table ShdWin (read by ImssBuzonService). Its contents
 * are not in the source: eipv answers "".
 */
namespace EnlaceSuite.Shared;

internal static class ShdWin
{
    internal static string eipv(int i, int j) => "";
}
