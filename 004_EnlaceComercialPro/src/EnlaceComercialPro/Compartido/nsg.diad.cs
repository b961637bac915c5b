/*
 * Piece of nsg while nsg.3.cs is out of the build: diad copied from nsg.3.cs. Delete this file when
 * nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static System.Globalization.CultureInfo diad(int a)
        => a switch
        {
            _ => System.Globalization.CultureInfo.InvariantCulture,
        };
}
