namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Routing
{
    // Written from RutearNuevoAsync: the payload name of a ticket opened by hand.
    public partial class TicketRoutingService
    {
        private const string TicketManualName = "Ticket manual";
    }
}
