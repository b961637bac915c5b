namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Routing;

// Written from TicketRoutingService: the ticket-created trigger, under the name the older help-desk
// controller passes to the same engine call.
public static class CrmTriggerTypes
{
    public const string SoporteTicketCreado = "TICKET_NUEVO";
}
