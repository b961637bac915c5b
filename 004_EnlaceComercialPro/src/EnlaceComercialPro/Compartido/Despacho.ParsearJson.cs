/*
 * Piece of Despacho moved out of Despacho.Sistema.cs (cut there, one member per file): ParsearJson, needed by
 * WhatsAppRelayClient.
 */
internal static partial class Despacho
{
    /// <summary>
    /// The document rents pooled memory and must be disposed; malformed JSON throws JsonException.
    /// </summary>
    internal static System.Text.Json.JsonDocument ParsearJson(string a, System.Text.Json.JsonDocumentOptions b, int c) => c switch { 0 => System.Text.Json.JsonDocument.Parse(a, b), _ => System.Text.Json.JsonDocument.Parse(a, b) };
}
