/*
 * Piece of Despacho written from its callers (ContraReciboController's orphan receipt, WhatsAppRelayClient),
 * found in no Despacho file: deletes a file.
 */
internal static partial class Despacho
{
    internal static void BorrarArchivo(string a, int b) { switch (b) { default: System.IO.File.Delete(a); break; } }
}
