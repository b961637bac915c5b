/*
 * Encryption of the original purchase XML for download (DescargarXmlCompra). The key material is not
 * in the source, so nothing can be encrypted here: EncryptFile answers null and the caller serves the
 * plain XML with the warning header, as it does whenever encryption is not possible.
 */
namespace EnlaceComercialPro.Services;

public static class CifradoHelper
{
    public const string ContentType = "application/octet-stream";

    public static byte[]? EncryptFile(string contenido) => null;

    public static string Aviso() => "xml-sin-cifrar";

    public static string CfdiEncName(string archivo) => archivo + ".enc";
}
