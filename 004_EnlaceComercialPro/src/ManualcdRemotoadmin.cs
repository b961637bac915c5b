/*
 * Compile-only stand-in for the code's hidden string table ManualcdRemotoadmin.fxu. Its contents
 * are not in the source: every id answers "", so what needs these strings (the relay's message
 * types and roles, the TURN settings' names) does not work here.
 */
internal static class ManualcdRemotoadmin
{
    internal static string fxu(int id) => "";
}
