/*
 * Piece of nsg while nsg.3.cs is out of the build: dhzz carries only its arms that need nothing
 * outside the build (copied from nsg.3.cs). Delete this file when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static decimal dhzz(decimal a, decimal b, int c)
        => c switch
        {
            1 => a + b,
            2 => a - b,
            3 => a / b,
            4 => System.Math.Min(a, b),
            5 => System.Math.Max(a, b),
            _ => a * b,
        };
}
