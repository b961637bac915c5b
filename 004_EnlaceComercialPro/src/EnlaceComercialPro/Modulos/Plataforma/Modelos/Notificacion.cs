/*
 * Defines two plain data shapes for in-app notifications: one notification with its target user,
 * severity, read state and optional link to an entity, and one per-user, per-type choice of
 * delivery channels.
 */
using System;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    /// <summary>
    /// Notificacion in-app (modelo slim). Columnas esperadas en append_system_notificaciones.
    /// </summary>
    public class NotificacionDto
    {
        public int IdNotificacion { get; set; }
        public string UsuarioDestino { get; set; } = "";
        public string Tipo { get; set; } = "";
        /// <summary>
        /// Severity starts as "info" when no value is given.
        /// </summary>
        public string Severidad { get; set; } = "info";
        public string Titulo { get; set; } = "";
        public string Mensaje { get; set; }
        public string? Url { get; set; }
        public string? EntidadTipo { get; set; }
        public int? EntidadId { get; set; }
        public bool Leida { get; set; }
        public DateTime FechaCreacion { get; set; }
        public DateTime? FechaLeida { get; set; }
    }

    public class NotificacionPreferenciaDto
    {
        public string Usuario { get; set; } = "";
        public string Tipo { get; set; } = "";
        /// <summary>
        /// Only the in-app channel is on by default and email and WhatsApp are off, so a new
        /// preference delivers in-app only until changed.
        /// </summary>
        public bool InApp { get; set; } = true;
        public bool Email { get; set; } = false;
        public bool WhatsApp { get; set; } = false;
    }
}
