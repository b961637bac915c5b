/*
 * Compile-only stand-in for the code's hidden string table (__f.__s). Its contents are not in the
 * source: every id answers "", so a job that needs one of these strings does not work here.
 */
internal static class __f
{
    internal static string __s(int id) => "";
}
