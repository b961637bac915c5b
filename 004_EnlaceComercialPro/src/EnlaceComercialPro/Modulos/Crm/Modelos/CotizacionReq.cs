namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Request minimal para crear o actualizar cotizacion.
    /// </summary>
    public class CotizacionReq
    {
        /// <summary>
        /// Id de cotizacion. Null en create y seteado en update.
        /// </summary>
        public int? IdCotizacion { get; set; }

        /// <summary>
        /// Id del prospecto.
        /// </summary>
        public int IdProspecto { get; set; }

        /// <summary>
        /// Notas adicionales.
        /// </summary>
        public string? NotasAdicionales { get; set; }

        /// <summary>
        /// Vigencia en días. Por default 365.
        /// </summary>
        public int VigenciaDias { get; set; } = 365;

        /// <summary>
        /// Origen de la cotizacion. Manual, Screenshot, Portal, Email.
        /// </summary>
        public string Origen { get; set; }

        /// <summary>
        /// Partidas. Lista que reemplaza las partidas existentes en update.
        /// </summary>
        public List<CotizacionPartidaReq> Partidas { get; set; } = new();
    }
}
