/*
 * Contract for lead assignment: automatic assignment of one prospect, with an optional force flag,
 * returning a user or null, plus listing, saving and deleting routing rules and checking an agent.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public interface ILeadRoutingService
{
    Task<string?> AsignarAutomaticamenteAsync(int idProspecto, bool forzar = false);
    Task<IEnumerable<RoutingReglaDto>> ListarReglasAsync();
    Task<int> GuardarReglaAsync(RoutingReglaDto req);
    Task EliminarReglaAsync(int idRegla);
    Task<string?> AgenteValidoAsync(string usuario);
}
