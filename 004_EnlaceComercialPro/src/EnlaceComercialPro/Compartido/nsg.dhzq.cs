/*
 * Piece of nsg while nsg.3.cs is out of the build: dhzq carries only its arms that need nothing
 * outside the build (copied from nsg.3.cs). Delete this file when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static string dhzq(string a, string b, string c, int d)
        => d switch
        {
            1 => System.IO.Path.Combine(a, b, c),
            2 => System.Text.RegularExpressions.Regex.Replace(a, b, c),
            _ => a + b + c,
        };
}
