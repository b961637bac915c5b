/*
 * Receives both the old and the new state, either of which may be null, so effects can depend on
 * the transition.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

/// <summary>
/// Hook único de efectos secundarios de un cambio de estado de ticket.
/// </summary>
public interface ITicketEstadoEffects
{
    Task AplicarAsync(int idTicket, string? anterior, string? nuevo, string usuario);
}
