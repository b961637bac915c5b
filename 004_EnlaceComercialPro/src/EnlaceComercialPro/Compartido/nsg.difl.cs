/*
 * Piece of nsg written from its callers (ResguardoBase), found in no nsg file: the encoder of the
 * backup index's JSON. Which encoder the code chose is not in the source; this answers the
 * serializer's default.
 */
internal static partial class nsg
{
    internal static System.Text.Encodings.Web.JavaScriptEncoder difl(int a) => a switch { _ => System.Text.Encodings.Web.JavaScriptEncoder.Default };
}
