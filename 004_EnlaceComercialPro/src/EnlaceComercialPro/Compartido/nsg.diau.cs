/*
 * Piece of nsg while nsg.3.cs is out of the build: diau carries only its arms that need nothing
 * outside the build (copied from nsg.3.cs). Delete this file when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static System.StringComparer diau(int a)
        => a switch
        {
            1 => System.StringComparer.Ordinal,
            2 => System.StringComparer.CurrentCultureIgnoreCase,
            _ => System.StringComparer.OrdinalIgnoreCase,
        };
}
