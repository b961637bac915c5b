/*
 * Describes a partial payment against a counter-receipt, with optional invoice lines, folio
 * filters, extracted data and PDF.
 */
namespace EnlaceComercialPro.Models
{
    public record PagoParcialRequest
    {
        public int IdContraRecibo { get; set; }
        public int ClienteId { get; set; }
        public decimal Monto { get; set; }
        public string? Cliente { get; set; }
        public List<DetalleFacturaPago>? Detalles { get; set; }
        public List<string>? FacturasFiltradas { get; set; }

        public ExtractedData? DatosExtraidos { get; set; }
        /// <summary>
        /// The PDF travels as Base64 text, not raw bytes.
        /// </summary>
        public string? PdfBase64 { get; set; }

        /// <summary>
        /// Kept as a string, so no date format is enforced here.
        /// </summary>
        public string? FechaPago { get; set; }
    }

    /// <summary>
    /// One invoice folio with its total inside Detalles.
    /// </summary>
    public record DetalleFacturaPago
    {
        public string? Folio { get; set; }
        public decimal Total { get; set; }
    }
}
