/*
 * Declares a single call for the dashboard data; diasGanado defaults to 30 days.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Dashboard;

public interface IDashboardCrmService
{
    /// <summary>
    /// Datos para el Cockpit del dashboard. soloDe filtra la tabla de leads por
    /// propietario (CreadoPor) para los operadores no-admin.
    /// </summary>
    Task<DashboardCrmData> GetDashboardAsync(string? soloDe = null, int diasGanado = 30);
}
