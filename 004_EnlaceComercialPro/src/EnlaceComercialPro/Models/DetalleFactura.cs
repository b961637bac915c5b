/*
 * Links an invoice ID to a counter-receipt ID, with folio, plant name and an order value.
 */
namespace EnlaceComercialPro.Models
{
    public class DetalleFactura
    {
        public int IdFactura { get; set; }
        public int IdContraRecibo { get; set; }
        public string Folio { get; set; }
        public string Planta { get; set; }
        public int Orden { get; set; }
    }
}
