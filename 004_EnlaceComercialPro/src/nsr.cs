/*
 * Compile-only stand-in for the code's hidden string table (nsr.Tdg, nsr.Mca). Its contents are not
 * in the source: every id answers "", so a job that needs one of these strings does not work here.
 */
internal static class nsr
{
    internal static string Tdg(int id) => "";
    internal static string Mca(int id) => "";
}
