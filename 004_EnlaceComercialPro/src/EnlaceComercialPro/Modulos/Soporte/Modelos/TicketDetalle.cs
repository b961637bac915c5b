/*
 * Models a single ticket's detail view. TicketDetalle pairs one TicketHeader, which holds the
 * ticket, prospect, reporting contact and close-request data, with the list of its MensajeRow
 * messages. Both members start as new empty instances, so a fresh TicketDetalle never has a null
 * header or message list.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos
{
    public class TicketDetalle
    {
        public TicketHeader Ticket { get; set; } = new();
        public List<MensajeRow> Mensajes { get; set; } = new();
    }

    public class TicketHeader
    {
        public int IdTicket { get; set; }
        public int IdProspecto { get; set; }
        public string Titulo { get; set; } = "";
        /// <summary>
        /// Declared nullable but defaults to an empty string, so it is null only when explicitly
        /// set that way.
        /// </summary>
        public string? Descripcion { get; set; } = "";
        public string Prioridad { get; set; } = nameof(Prioridad);
        public string Estado { get; set; } = nameof(Estado);
        public string? AsignadoA { get; set; }
        public DateTime FechaCreacion { get; set; }
        public DateTime? FechaCierre { get; set; }
        public DateTime? SLA_Vencimiento { get; set; }
        public string CreadoPor { get; set; } = "";
        public string ProspectoNombre { get; set; } = "";
        public string? ProspectoEmpresa { get; set; }
        public string? ProspectoEmail { get; set; }
        public string? ProspectoTelefono { get; set; }
        public string? ProspectoRfc { get; set; }
        public string? Producto { get; set; }
        public string? Zona { get; set; }
        public string? LinkSoporteRemoto { get; set; }
        /// <summary>1, 2 o 3 según quién atendió (null = no atendido aún)</summary>
        public int? Nivel { get; set; }
        public string? ContactoReporto { get; set; }
        public string? ContactoTelefono { get; set; }
        public string? ContactoCorreo { get; set; }
        public string? Canal { get; set; }
        /// <summary>
        /// The four Cierre fields describe a close request: its type, its justification, who
        /// requested it and when. All four are nullable.
        /// </summary>
        public string? CierreTipo { get; set; }
        public string? CierreJustificacion { get; set; }
        public string? CierreSolicitadoPor { get; set; }
        public DateTime? CierreSolicitadoEn { get; set; }
    }

    public class MensajeRow
    {
        public int IdMensaje { get; set; }
        /// <summary>
        /// Links the message to its ticket through the same IdTicket as TicketHeader.
        /// </summary>
        public int IdTicket { get; set; }
        public string Remitente { get; set; } = "";
        public string Cuerpo { get; set; } = "";
        public bool Interno { get; set; }
        public DateTime FechaCreacion { get; set; }
    }
}
