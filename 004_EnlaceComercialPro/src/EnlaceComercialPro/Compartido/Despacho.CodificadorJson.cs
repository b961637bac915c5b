/*
 * Piece of Despacho written from its callers (ResguardoBase), found in no Despacho file: the encoder of the
 * backup index's JSON. Which encoder the code chose is not in the source; this answers the
 * serializer's default.
 */
internal static partial class Despacho
{
    internal static System.Text.Encodings.Web.JavaScriptEncoder CodificadorJson(int a) => a switch { _ => System.Text.Encodings.Web.JavaScriptEncoder.Default };
}
