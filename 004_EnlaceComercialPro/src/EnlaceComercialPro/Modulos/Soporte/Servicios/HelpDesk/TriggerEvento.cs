/*
 * The automation triggers TicketEstadoEffects fires (written from its callers), with the names the
 * older help-desk controller passes to the same engine calls.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

public static class TriggerEvento
{
    public const string TicketCambioEstado = "TICKET_ESTADO_CAMBIADO";
    public const string TicketCerrado = "TICKET_CERRADO";
}
