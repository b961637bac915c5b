/*
 * Piece of nsg while nsg.5.cs is out of the build: diis carries only its default arm (copied from
 * nsg.5.cs), the one its callers in the build use. Delete this file when nsg.5.cs comes in.
 */
internal static partial class nsg
{
    internal static int diis(string text, int selector)
        => selector switch
        {
            _ => int.Parse(text),
        };
}
