/*
 * Carries a new amount and invoice list for one receipt folio.
 */
namespace EnlaceComercialPro.Models;

public record ActualizarPagoRequest
{
    public string FolioRecepcion { get; set; }
    public decimal NuevoMonto { get; set; }
    public List<FacturaMini> NuevasFacturas { get; set; }
}
