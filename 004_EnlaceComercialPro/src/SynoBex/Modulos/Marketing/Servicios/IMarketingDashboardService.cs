/*
 * Contract for the marketing funnel over a day window, optionally for one company.
 */
namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

/// <summary>Dashboard ejecutivo de marketing (embudo).</summary>
public interface IMarketingDashboardService
{
    Task<MarketingEmbudo> EmbudoAsync(int dias, string? empresa = null);
}
