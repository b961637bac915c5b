/*
 * Contract for CRM report queries that return untyped rows. It covers pipeline by seller, won and
 * lost by month (12 months by default), tickets by agent and by level and state, activities by
 * type, forecast by stage, licenses expiring within 60 days by default, and leads by channel and
 * campaign. Every method takes an optional soloDe filter.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;

public interface IReportesCrmService
{
    Task<IEnumerable<object>> PipelinePorVendedorAsync(DateTime? desde, DateTime? hasta, string? soloDe = null);
    Task<IEnumerable<object>> GanadosPerdidosPorMesAsync(int meses = 12, string? soloDe = null);
    Task<IEnumerable<object>> TicketsPorAgenteAsync(DateTime? desde, DateTime? hasta, string? soloDe = null);
    Task<IEnumerable<object>> TicketsPorNivelEstadoAsync(string? soloDe = null);
    Task<IEnumerable<object>> ActividadesPorTipoAsync(DateTime? desde, DateTime? hasta, string? soloDe = null);
    Task<IEnumerable<object>> ForecastPorEtapaAsync(string? soloDe = null);
    Task<IEnumerable<object>> LicenciasPorVencerAsync(int diasUmbral = 60, string? soloDe = null);
    Task<IEnumerable<object>> LeadsPorCanalCampanaAsync(DateTime? desde, DateTime? hasta, string? soloDe = null);
}
