/*
 * Compile-only stand-in for the hidden check table ShdNum (read by ImssBuzonService before it signs in).
 * Its rule is not in the source: eiguo answers false, so the mailbox query refuses.
 */
namespace EnlaceSuite.Shared;

internal static class ShdNum
{
    internal static bool eiguo(int i) => false;
}
