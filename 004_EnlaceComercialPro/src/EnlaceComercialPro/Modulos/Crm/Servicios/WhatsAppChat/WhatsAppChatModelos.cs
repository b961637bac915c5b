/*
 * Data shapes for chat history: a summary of one conversation per phone and a single message. The
 * date setters on both mark every stored value as UTC.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat
{
    /// <summary>Resumen de una conversacion por telefono.</summary>
    public class WaConversacion
    {
        private DateTime _ultimaFecha;

        public string Telefono { get; set; } = "";
        public string Contacto { get; set; }
        public string UltimoTexto { get; set; }
        public DateTime UltimaFecha
        {
            get => _ultimaFecha;
            // SpecifyKind only relabels the value and does not convert it, so a local 10:00 is
            // stored as 10:00 UTC.
            set => _ultimaFecha = DateTime.SpecifyKind(value, DateTimeKind.Utc);
        }
        public int NoLeidos { get; set; }
        public int? IdProspecto { get; set; }
    }

    /// <summary>Un mensaje del historial de la conversacion.</summary>
    public class WaMensaje
    {
        private DateTime _fechaCreacion;

        public long IdMensaje { get; set; }
        public string Direccion { get; set; } = "";
        public string Tipo { get; set; } = "";
        public string Texto { get; set; }
        public DateTime FechaCreacion
        {
            get => _fechaCreacion;
            // Relabels the value as UTC the same way as in the conversation summary, leaving the
            // clock time unchanged.
            set => _fechaCreacion = DateTime.SpecifyKind(value, DateTimeKind.Utc);
        }
    }
}
