/*
 * Two entry points, by ticket or by prospect, both taking an optional priority and returning the
 * same computed SLA shape.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;

/// <summary>
/// SLA efectivo por ticket = (SLA base de la póliza del cliente, si tiene) ó (regla generada, si no).
/// </summary>
public interface ISlaPorClienteService
{
    Task<SlaCalculado> CalcularPorTicketAsync(int idTicket, string? prioridad);
    Task<SlaCalculado> CalcularPorProspectoAsync(int idProspecto, string? prioridad);
}
