/*
 * Carries an invoice verification request: document ID, folio and optional notes.
 */
namespace EnlaceComercialPro.Models
{
    public record FacturaVerificacionRequest
    {
        public long IdDocumento { get; set; }
        public string Folio { get; set; } = "";
        public string? Notas { get; set; }
    }
}
