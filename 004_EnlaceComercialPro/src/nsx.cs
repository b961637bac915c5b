/*
 * Compile-only stand-in for the code's hidden string table (nsx.dht). Its contents are not in the
 * source: every text answers "", so a job that needs one of these strings does not work here.
 */
internal static class nsx
{
    internal static string dht(string c) => "";
}
