/*
 * Compile-only stand-in for the code's hidden constant table (nsh.dltr). Its contents are not in
 * the source: every id answers 0, so a job that needs one of these constants does not work here.
 */
internal static class nsh
{
    internal static int dltr(int id) => 0;
    internal static long dltr(long id) => 0;
}
