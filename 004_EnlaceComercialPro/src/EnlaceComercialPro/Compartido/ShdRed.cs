/*
 * Compile-only stand-in for the hidden string and number table ShdRed (read by ImssBuzonService). Its
 * contents are not in the source: aref answers "" and alaq 0.
 */
namespace EnlaceSuite.Shared;

internal static class ShdRed
{
    internal static string aref(int i) => "";
    internal static long alaq(int i) => 0;
}
