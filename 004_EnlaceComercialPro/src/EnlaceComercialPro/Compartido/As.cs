/*
 * Compile-only stand-in for the code's hidden string table (As.qax). Its contents are not in the
 * source: every id answers "", so a job that needs one of these strings does not work here.
 */
internal static class As
{
    internal static string qax(int id) => "";
}
