/*
 * Piece of Despacho moved out of Despacho.Sistema.cs (cut there, one member per file): CodificacionTexto, needed by
 * WhatsAppRelayClient.
 */
internal static partial class Despacho
{
    /// <summary>
    /// Selector 3 is UTF-16 little-endian, not UTF-32. ASCII decodes every byte above 0x7F as '?',
    /// while Latin1 maps each byte to exactly one character.
    /// </summary>
    internal static System.Text.Encoding CodificacionTexto(int a) => a switch { 0 => System.Text.Encoding.UTF8, 1 => System.Text.Encoding.Latin1, 2 => System.Text.Encoding.ASCII, 3 => System.Text.Encoding.Unicode, _ => System.Text.Encoding.UTF8 };
}
