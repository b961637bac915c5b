/*
 * Piece of nsg while nsg.8.cs is out of the build: djgs carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static bool djgs(string p0, string p1, bool p2, global::BCrypt.Net.HashType p3, int __ordinal)
        => __ordinal switch
        {
            _ => global::BCrypt.Net.BCrypt.Verify(p0, p1, p2, p3),
        };
}
