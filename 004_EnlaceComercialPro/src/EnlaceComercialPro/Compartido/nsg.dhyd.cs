/*
 * Piece of nsg written from its callers (ContraReciboController's payment folder, BuzonOCService),
 * found in no nsg file: joins the parts of a path.
 */
internal static partial class nsg
{
    internal static string dhyd(string[] a, int b) => b switch { _ => System.IO.Path.Combine(a) };
}
