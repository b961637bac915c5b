/*
 * Compile-only stand-in for the code's hidden string table (StringTable.Get). Its contents are not in
 * the source: every id answers "", so a job that needs one of these strings does not work here.
 */
internal static class StringTable
{
    internal static string Get(int id) => "";
}
