/*
 * Ticket email contract with one method per event: closure summary, new-message notice, client
 * lifecycle mails and internal-only notices. Each method takes only Ids, so the implementation
 * loads the ticket data itself.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

public interface IHelpDeskMailService
{
    Task EnviarResumenCierreAsync(int idTicket);
    Task EnviarNotificacionNuevoMensajeAsync(int idTicket, int idMensaje);

    // Correos de ciclo de vida (plantillas editables — ver IPlantillaCorreoService).
    Task EnviarAcuseAltaAsync(int idTicket);
    Task EnviarAvisoAsignadoAsync(int idTicket);
    Task EnviarAvisoEnProcesoAsync(int idTicket);

    // Avisos INTERNOS (sin visibilidad del cliente).
    Task EnviarAvisoNuevoTicketInternoAsync(int idTicket);
    Task EnviarAvisoAsignadoAgenteAsync(int idTicket);
}
