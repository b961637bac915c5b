/*
 * Piece of nsg while nsg.3.cs is out of the build: dhzo carries only its arms that need nothing
 * outside the build (copied from nsg.3.cs). Delete this file when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static bool dhzo(System.DateTime a, System.DateTime b, int c)
        => c switch
        {
            1 => a > b,
            2 => a < b,
            3 => a >= b,
            4 => a != b,
            5 => a == b,
            _ => a <= b,
        };
}
