/*
 * Piece of nsg written from its callers (ContraReciboController's orphan receipt, WhatsAppRelayClient),
 * found in no nsg file: deletes a file.
 */
internal static partial class nsg
{
    internal static void dhyw(string a, int b) { switch (b) { default: System.IO.File.Delete(a); break; } }
}
