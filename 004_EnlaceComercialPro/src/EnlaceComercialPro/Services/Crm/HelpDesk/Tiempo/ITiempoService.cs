using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Tiempo;

/// <summary>Registro de tiempo por clase de actividad.</summary>
public interface ITiempoService
{
    Task<IReadOnlyList<TipoActividadItem>> ListarTiposAsync();
    /// <summary>
    /// Returns the log entries and the ticket totals together as one tuple.
    /// </summary>
    Task<(IReadOnlyList<TiempoLogItem> logs, TiempoTotalTicket totales)> ListarPorTicketAsync(int idTicket);

    /// <summary>Inicia un cronómetro.</summary>
    Task<int> IniciarAsync(int idTicket, int idAgente, string tipo, string? descripcion);
    /// <summary>Detiene el cronómetro del agente.</summary>
    Task<bool> DetenerAsync(int idTicket, int idAgente);

    /// <summary>Registro manual de tiempo.</summary>
    Task<int> RegistrarManualAsync(int idTicket, int idAgente, TiempoManualRequest req);
}
