/*
 * Piece of nsg while nsg.3.cs is out of the build: dibl copied from nsg.3.cs. Delete this file
 * when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static decimal dibl(decimal a, int b, int c)
        => c switch
        {
            1 => decimal.Round(a, b),
            _ => System.Math.Round(a, b),
        };
}
