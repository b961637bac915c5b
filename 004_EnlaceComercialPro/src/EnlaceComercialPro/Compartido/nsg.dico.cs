/*
 * Piece of nsg while nsg.4.cs is out of the build: dico carries only its arms that need nothing
 * outside the build (copied from nsg.4.cs). Delete this file when nsg.4.cs comes in.
 */
internal static partial class nsg
{
    internal static string dico(string a, string b, string c, string d, int e) => e switch { 0 => a + b + c + d, 1 => System.IO.Path.Combine(a, b, c, d), _ => a + b + c + d };
}
