/*
 * Written from its caller (CentrosDocumentosController): the type of an uploaded file told by its
 * own first bytes (the PDF and image signatures of ReglasDocumentoAlta), with the extension it is
 * stored under. Null for anything else.
 */
namespace EnlaceComercialPro.Modulos.Personal;

internal static class Documento
{
    public static (string extension, string mime)? DetectarMagicBytes(byte[] b)
    {
        if (ReglasDocumentoAlta.EsPdfValido(b)) return (".pdf", "application/pdf");
        return ReglasDocumentoAlta.TipoImagenReal(b) switch
        {
            "image/jpeg" => (".jpg", "image/jpeg"),
            "image/png" => (".png", "image/png"),
            "image/webp" => (".webp", "image/webp"),
            _ => null,
        };
    }
}
