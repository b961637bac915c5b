namespace EnlaceComercialPro.Models
{
    public class DetalleFactura
    {
        public int IdFactura { get; set; }
        public int IdContraRecibo { get; set; }
        public string Folio { get; set; }
        public string Planta { get; set; }
        /// <summary>
        /// Plain int, so nothing here enforces unique or gapless values.
        /// </summary>
        public int Orden { get; set; }
    }
}
