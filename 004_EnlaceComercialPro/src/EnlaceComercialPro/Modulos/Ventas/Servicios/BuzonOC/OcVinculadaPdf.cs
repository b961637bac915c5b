/*
 * Joins the PDF of a received PO with its linked invoice PDF (and the invoice's attachment), in the
 * namespace its caller (BuzonOCService.OcLigadaAFacturaAsync) names; written from that call, over
 * PdfPig's document builder.
 */
using UglyToad.PdfPig;
using UglyToad.PdfPig.Writer;

namespace EnlaceComercialPro.Builders;

public static class OcVinculadaPdf
{
    public static (byte[] Pdf, string Nombre) Componer(byte[] ocPdf, string ocNombre, string? cabecera, string? detalle,
        byte[]? facturaPdf, byte[]? adjunto, string? adjuntoNombre)
    {
        var partes = new List<byte[]> { ocPdf };
        if (facturaPdf is { Length: > 0 }) partes.Add(facturaPdf);
        if (adjunto is { Length: > 0 } && (adjuntoNombre ?? "").EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)) partes.Add(adjunto);
        var pdf = partes.Count == 1 ? ocPdf : PdfMerger.Merge(partes);
        return (pdf, "OC_Factura_" + Path.GetFileNameWithoutExtension(ocNombre) + ".pdf");
    }
}
