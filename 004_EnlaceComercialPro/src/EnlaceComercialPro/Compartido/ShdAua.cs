/*
 * Compile-only stand-in for the hidden step ShdAua.eiLog (called by ImssBuzonService). What it does is
 * not in the source: it does nothing.
 */
namespace EnlaceSuite.Shared;

internal static class ShdAua
{
    internal static void eiLog() { }
}
