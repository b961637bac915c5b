/*
 * Lists, creates and removes links between tickets; TicketsDeAsync returns the two ticket ids a
 * link joins, or null.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Vinculos;

/// <summary>Vínculos entre tickets.</summary>
public interface IVinculosService
{
    Task<IReadOnlyList<VinculoItem>> ListarPorTicketAsync(int idTicket);
    Task<int> CrearAsync(int idTicket, int idOtroTicket, string tipo, string usuario);
    Task<bool> EliminarAsync(int idVinculo);
    Task<(int, int)?> TicketsDeAsync(int idVinculo);
}
