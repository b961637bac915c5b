namespace EnlaceComercialPro.Modulos.Soporte;

// Written from HelpDeskController: the ticket-created trigger, as the routing service names it.
public static class AutomationTriggerType
{
    public const string TicketCreated = EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Routing.CrmTriggerTypes.SoporteTicketCreado;
}
