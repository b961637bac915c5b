/*
 * Piece of Despacho written from its caller (WhatsAppRelayClient), found in no Despacho file: writes a text
 * file whole (the relay activation, written to a temporary file before it is moved into place).
 */
internal static partial class Despacho
{
    internal static void EscribirTextoArchivo(string a, string b, int c) { switch (c) { default: System.IO.File.WriteAllText(a, b); break; } }
}
