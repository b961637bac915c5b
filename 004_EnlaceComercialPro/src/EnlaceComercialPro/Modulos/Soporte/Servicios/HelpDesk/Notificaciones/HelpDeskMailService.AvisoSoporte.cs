/*
 * Sends the new-ticket notifications through the platform notification engine: a receipt to the
 * ticket's address first, then a notice to support staff. Both sends share one key built from the
 * ticket id, and any failure is logged as a warning rather than thrown.
 */
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

/// <summary>
/// Puente entre HelpDesk y el motor Plataforma.Notificaciones.
/// </summary>
public partial class HelpDeskMailService : IHelpDeskMailService
{
    private async Task NotificarSoporteAsync(int idTicket)
    {
        // With no notification engine, the method returns before the try, so nothing is attempted
        // or logged.
        if (_notificaciones is null)
            return;

        try
        {
            if (!await NotificacionesHabilitadasAsync())
                return;

            var datos = await ObtenerDatosTicketAsync(idTicket);
            // A missing ticket or blank address skips both sends, staff notice included.
            if (datos is null || string.IsNullOrWhiteSpace(datos.Value.Item3))
                return;

            // For ticket 42 this yields "helpdesk:ticket-nuevo:42", passed to both sends.
            string dedupeKey = $"helpdesk:ticket-nuevo:{idTicket}";
            await _notificaciones.EnviarAsync(
                datos.Value.Item3,
                "Recibimos tu solicitud de soporte",
                $"Tu ticket #{idTicket} fue registrado: {datos.Value.Item1}",
                datos.Value.Item4,
                dedupeKey,
                SOPORTE_MODULO,
                SOPORTE_SOLICITUDES_CLAVE,
                idTicket);

            var destinatarios = (await ObtenerCorreosSoporteAsync())
                .Where(correo => !string.Equals(correo, datos.Value.Item3, StringComparison.OrdinalIgnoreCase))
                .ToList();
            if (destinatarios.Count <= 0)
                return;

            await _notificaciones.EnviarAVariosAsync(
                destinatarios,
                "[Soporte] Nuevo ticket",
                $"Nuevo ticket #{idTicket} - {datos.Value.Item3}",
                datos.Value.Item1,
                dedupeKey,
                SOPORTE_MODULO,
                SOPORTE_SOLICITUDES_CLAVE,
                idTicket);
        }
        catch (Exception ex)
        {
            // The exception is not rethrown, so the caller continues.
            _log.LogWarning(ex, "No se pudieron crear las notificaciones para #{Folio}", idTicket);
        }
    }
}
