namespace EnlaceComercialPro.Models
{
    public class PlantaCliente
    {
        public int IdPlanta { get; set; }
        public int IdClienteLorlerel { get; set; }
        public string NombrePlanta { get; set; }
        /// <summary>
        /// Nullable, so a site may exist with no region assigned.
        /// </summary>
        public int? IdRegion { get; set; }
    }
}
