/*
 * Piece of nsg written from its caller (WhatsAppRelayClient), found in no nsg file: writes a text
 * file whole (the relay activation, written to a temporary file before it is moved into place).
 */
internal static partial class nsg
{
    internal static void dhyc(string a, string b, int c) { switch (c) { default: System.IO.File.WriteAllText(a, b); break; } }
}
