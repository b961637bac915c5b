/*
 * Supplies all the CRM dashboard data in one call that takes no parameters.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Dashboard;

public interface IDashboardCrmService
{
    Task<DashboardCrmData> GetDashboardAsync();
}
