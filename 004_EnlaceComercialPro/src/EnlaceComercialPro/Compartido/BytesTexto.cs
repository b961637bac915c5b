/*
 * Written from its caller (Despacho.TextoDeBytes, selector 0 and its default arm): the bytes read as UTF-8 text,
 * beside the Base64, hex and Base32 arms of the same dispatcher.
 */
internal static class BytesTexto
{
    internal static string Convertir(byte[] datos) => System.Text.Encoding.UTF8.GetString(datos);
}
