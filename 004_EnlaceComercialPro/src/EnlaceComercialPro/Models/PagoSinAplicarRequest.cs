/*
 * Records a client payment amount with optional extracted data and PDF, linked to no
 * counter-receipt.
 */
namespace EnlaceComercialPro.Models
{
    public record PagoSinAplicarRequest
    {
        public decimal Monto { get; set; }
        public int ClienteId { get; set; }
        public string? NombreCliente { get; set; }
        public ExtractedData? DatosExtraidos { get; set; }
        public string? PdfBase64 { get; set; }
    }
}
