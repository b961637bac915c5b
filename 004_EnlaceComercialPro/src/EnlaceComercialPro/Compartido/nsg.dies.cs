/*
 * Piece of nsg moved out of nsg.4.cs (cut there, one member per file): dies, needed by
 * WhatsAppRelayClient.
 */
internal static partial class nsg
{
    /// <summary>
    /// The document rents pooled memory and must be disposed; malformed JSON throws JsonException.
    /// </summary>
    internal static System.Text.Json.JsonDocument dies(string a, System.Text.Json.JsonDocumentOptions b, int c) => c switch { 0 => System.Text.Json.JsonDocument.Parse(a, b), _ => System.Text.Json.JsonDocument.Parse(a, b) };
}
