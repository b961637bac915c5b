namespace EnlaceComercialPro.Models
{
    public class MaestroContraRecibo
    {
        public int IdContraRecibo { get; set; }
        public int BusinessEntityID { get; set; }
        public DateTime FechaCR { get; set; }
        public string Planta { get; set; }

        /// <summary>
        /// Starts empty, so details can be added without a null check.
        /// </summary>
        public List<DetalleFactura> Detalles { get; set; } = new List<DetalleFactura>();
    }
}
