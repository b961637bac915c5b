using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.PolizaLicencia;

/// <summary>
/// Resolución de póliza + licencias del cliente asociado al ticket.
/// </summary>
public interface IPolizaLicenciaService
{
    /// <summary>Devuelve la póliza activa del cliente del ticket, o null si no hay.</summary>
    Task<PolizaTicketItem?> ObtenerPolizaActivaPorTicketAsync(int idTicket);

    /// <summary>Devuelve las licencias del cliente del ticket.</summary>
    Task<IReadOnlyList<LicenciaTicketItem>> ListarLicenciasPorTicketAsync(int idTicket);
}
