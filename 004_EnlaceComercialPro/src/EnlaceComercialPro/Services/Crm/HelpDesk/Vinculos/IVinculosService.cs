/*
 * Links between tickets: list by ticket, create a link to another ticket with an optional type and
 * user, and delete by link id.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Vinculos;

/// <summary>Vínculos entre tickets.</summary>
public interface IVinculosService
{
    Task<IReadOnlyList<VinculoItem>> ListarPorTicketAsync(int idTicket);
    Task<int> CrearAsync(int idTicket, int idOtroTicket, string? tipo, string? usuario);
    Task<bool> EliminarAsync(int idVinculo);
}
