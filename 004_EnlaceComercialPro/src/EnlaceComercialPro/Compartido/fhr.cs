/*
 * Compile-only stand-in for the hidden-name class fhr (used by Despacho.BytesOcultosFhr). What amvg makes of its
 * two byte arrays is not in the source: it answers an empty array.
 */
internal static class fhr
{
    internal static byte[] amvg(byte[] a, byte[] b) => System.Array.Empty<byte>();
}
