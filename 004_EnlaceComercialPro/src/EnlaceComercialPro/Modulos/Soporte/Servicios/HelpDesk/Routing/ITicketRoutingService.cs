/*
 * Routes a newly created ticket, with optional extra key-value context.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Routing;

public interface ITicketRoutingService
{
    Task RutearNuevoAsync(int idTicket, IDictionary<string, object?>? extra = null);
}
