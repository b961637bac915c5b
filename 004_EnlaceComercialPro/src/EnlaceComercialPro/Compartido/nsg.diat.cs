/*
 * Piece of nsg while nsg.3.cs is out of the build: diat carries only its arm 1 (copied from
 * nsg.3.cs), the one its callers in the build use, as its only arm. Delete this file when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static string diat(object a, int b)
        => b switch
        {
            _ => System.Convert.ToString(a),
        };
}
