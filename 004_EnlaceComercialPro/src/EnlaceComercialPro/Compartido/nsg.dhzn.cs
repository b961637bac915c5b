/*
 * Piece of nsg while nsg.3.cs is out of the build: dhzn copied from nsg.3.cs. Delete this file
 * when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static bool dhzn(string a, string b, System.StringComparison c, int d)
        => d switch
        {
            _ => string.Equals(a, b, c),
        };
}
