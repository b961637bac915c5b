/*
 * Service-level dashboard contract without period parameters, returning untyped objects for
 * overall metrics, top debtors and clients, per-client statistics and historical totals.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IDashboardService
    {
        Task<object> ObtenerDashboardInteligenteAsync();
        Task<System.Collections.Generic.IEnumerable<object>> ObtenerTopDeudoresAsync();
        Task<System.Collections.Generic.IEnumerable<object>> ObtenerTopClientesAsync();
        Task<object> ObtenerEstadisticasClienteAsync(int clienteId);
        Task<object> ObtenerTotalesHistoricosAsync();
    }
}
