using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Booking;

/// <summary>Notificaciones transaccionales de booking (sin marketing): confirmación,
/// recordatorio y cancelación. Envian por SMTP SIN filtro de marketing (primera
/// comunicación 1:1 tras acción del usuario) y adjuntan un .ics para "Añadir a mi
/// calendario". Se disparan desde la propia app (igual que HelpDesk).</summary>
public interface IBookingNotificacionesService
{
    /// <summary>Envía la confirmación con el .ics adjunto. Idempotente vía FechaConfirm.</summary>
    Task<(bool Ok, string? Motivo)> EnviarConfirmacionAsync(int idReserva);

    /// <summary>Envía el recordatorio 24h antes con el .ics adjunto. Idempotente.</summary>
    Task<(bool Ok, string? Motivo)> EnviarRecordatorioAsync(int idReserva);

    /// <summary>Envía la cancelación con cancela.ics para que el invitado retire el evento.
    /// Idempotente vía FechaCanceladaNotif (re-agendar resetea y permite re-notificar).</summary>
    Task<(bool Ok, string? Motivo)> EnviarCancelacionAsync(int idReserva);

    /// <summary>Archivo iCalendar (UTC + VALARM 15 min + URL de cancelar) para una reserva.</summary>
    Task<byte[]> GenerarIcsAsync(int idReserva);
}
