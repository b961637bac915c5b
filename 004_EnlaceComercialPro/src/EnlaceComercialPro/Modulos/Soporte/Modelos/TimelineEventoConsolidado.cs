/*
 * Represents one message in a timeline merged from several tickets, tagged with its source ticket
 * and whether that ticket is the master.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos
{
    /// <summary>
    /// Un evento del timeline consolidado de varios tickets.
    /// </summary>
    public class TimelineEventoConsolidado
    {
        public int IdMensaje { get; set; }
        public int IdTicket { get; set; }
        public bool EsTicketMaster { get; set; }
        public string Remitente { get; set; } = "";
        public string Cuerpo { get; set; } = "";
        public bool Interno { get; set; }
        public DateTime FechaCreacion { get; set; }
        /// <summary>
        /// Defaults to the text "Tipo" through nameof.
        /// </summary>
        public string Tipo { get; set; } = nameof(Tipo);
    }
}
