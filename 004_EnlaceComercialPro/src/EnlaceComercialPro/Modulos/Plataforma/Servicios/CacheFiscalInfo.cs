/*
 * Holds the availability, client count, last refresh time and error reported for a fiscal cache.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    public class CacheFiscalInfo
    {
        public bool Disponible { get; set; }
        public int TotalClientes { get; set; }
        public DateTime? UltimaActualizacion { get; set; }
        public string? Error { get; set; }
    }
}
