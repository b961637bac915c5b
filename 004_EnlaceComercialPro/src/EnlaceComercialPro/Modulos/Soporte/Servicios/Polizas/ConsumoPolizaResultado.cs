/*
 * A plain settable result holder with no validation or logic of its own.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas
{
    public class ConsumoPolizaResultado
    {
        public int IdMovimiento { get; set; }
        public decimal HorasCubiertas { get; set; }
        public decimal HorasExtra { get; set; }
        public decimal HorasNoCubiertas { get; set; }
        /// <summary>
        /// Nothing here derives this flag from the hour fields.
        /// </summary>
        public bool Agotada { get; set; }
    }
}
