using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.ClientesLorlerel;

/// <summary>
/// Acceso a los clientes finales del ERP para usarlos como contraparte de tickets:
/// el agente busca al empleado/cliente que reportó el incidente.
/// </summary>
public interface IClientesLorlerelService
{
    /// <summary>
    /// limite defaults to 25, the same default as IHelpDeskRepository.BuscarProspectosAsync.
    /// </summary>
    Task<IReadOnlyList<ClienteBriteVextem>> BuscarAsync(string texto, int limite = 25);

    /// <summary>
    /// Da de alta un prospecto en el CRM a partir de un cliente del ERP.
    /// </summary>
    Task<int> VincularComoProspectoAsync(int businessEntityId, string? usuario);
}
