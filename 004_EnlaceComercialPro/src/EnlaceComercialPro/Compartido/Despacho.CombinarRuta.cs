/*
 * Piece of Despacho written from its callers (ContraReciboController's payment folder, BuzonOCService),
 * found in no Despacho file: joins the parts of a path.
 */
internal static partial class Despacho
{
    internal static string CombinarRuta(string[] a, int b) => b switch { _ => System.IO.Path.Combine(a) };
}
