using System.Threading.Tasks;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Sla;

public interface ISlaPorClienteService
{
    /// <summary>SLA efectivo del ticket según su prioridad.</summary>
    Task<SlaCalculado> CalcularPorTicketAsync(int idTicket, string prioridad);
    /// <summary>
    /// Returns the same result type, keyed by prospect instead of ticket.
    /// </summary>
    Task<SlaCalculado> CalcularPorProspectoAsync(int idProspecto, string prioridad);
}
