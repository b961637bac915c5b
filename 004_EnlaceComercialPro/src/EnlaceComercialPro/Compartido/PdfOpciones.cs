/*
 * Page options handed to IHtmlToPdf.RenderAsync: paper format, orientation, background, margins and
 * the label that tags log lines and temporary file names. Written from its callers.
 */
namespace EnlaceComercialPro.Services;

public sealed class PdfOpciones
{
    public string Formato { get; set; } = "Letter";
    public bool Horizontal { get; set; }
    public bool ImprimirFondo { get; set; } = true;
    public string MargenTop { get; set; } = "10mm";
    public string MargenBottom { get; set; } = "10mm";
    public string MargenLeft { get; set; } = "10mm";
    public string MargenRight { get; set; } = "10mm";
    public string Etiqueta { get; set; } = "pdf";
}
