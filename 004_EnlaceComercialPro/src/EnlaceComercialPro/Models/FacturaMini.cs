/*
 * Holds an invoice folio with its total, and payment details extracted as nullable strings, the
 * payment date included.
 */
namespace EnlaceComercialPro.Models
{
    public record FacturaMini
    {
        public string folio { get; set; }
        public decimal total { get; set; }
    }
    public record ExtractedData
    {
        public string? Rfc { get; set; }
        public string? Rastreo { get;  set; }
        public string? Cuenta { get;   set; }
        public string? Concepto { get;  set; }
        public string? FechaPago { get; set; }
    }
}
