namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Item unificado del timeline de una empresa.
    /// Combina comentarios, archivos, licencias, cotizaciones y cambios de estatus.
    /// </summary>
    public class EventoTimeline
    {
        /// <summary>
        /// Tipo: Comentario, Archivo, Licencia, Cotizacion, Estatus.
        /// </summary>
        public string Tipo { get; set; } = "";

        /// <summary>
        /// Subtipo opcional. Para Comentario: Comentario/Llamada/Email/Reunion/WhatsApp/Nota.
        /// </summary>
        public string? Subtipo { get; set; }

        /// <summary>
        /// Titulo del evento.
        /// </summary>
        public string Titulo { get; set; } = "";

        /// <summary>
        /// Detalle. Para Comentario es el Comentario. Para Archivo la Descripcion o el NombreOriginal.
        /// Para Licencia el Folio y producto. Para Cotizacion el TotalPropuesta. Para Estatus la transicion.
        /// </summary>
        public string? Cuerpo { get; set; }

        /// <summary>
        /// Id de la entidad origen (Consecutivo del Comentario, IdDocumento del Archivo, IdLicencia, IdCotizacion, INSTANCEID del StageChanged).
        /// </summary>
        public int? IdEntidadOrigen { get; set; }

        /// <summary>
        /// Usuario que genero el evento.
        /// </summary>
        public string? Usuario { get; set; }

        /// <summary>
        /// Fecha del evento.
        /// </summary>
        public DateTime Fecha { get; set; }

        /// <summary>
        /// URL para abrir el detalle completo del evento. Puede ser null.
        /// </summary>
        public string? UrlDetalle { get; set; }
    }
}
