/*
 * Describes a client plant, linked to an accounting-system client and optionally to a region.
 */
namespace EnlaceComercialPro.Models
{
    public class PlantaCliente
    {
        public int IdPlanta { get; set; }
        public int IdClienteLorlerel { get; set; }
        public string NombrePlanta { get; set; }
        public int? IdRegion { get; set; }
    }
}
