/*
 * Piece of nsg while nsg.3.cs is out of the build: dhzy copied from nsg.3.cs. Delete this file
 * when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static bool dhzy(decimal a, decimal b, int c)
        => c switch
        {
            1 => a < b,
            2 => a >= b,
            3 => a <= b,
            4 => a == b,
            5 => a != b,
            _ => a > b,
        };
}
