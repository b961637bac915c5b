/*
 * Contract for advanced CRM reports: pipeline and ticket trends, the conversion funnel, time in
 * stage, prospect anomalies, average CSAT and a snapshot for the current day. Trend and CSAT
 * windows default to 30 days, and anomalies default to 60 days with a z threshold of 2.0.
 */
using EnlaceComercialPro.Services.Crm.Reportes;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;

public interface IReportesAvanzadosService
{
    Task<IEnumerable<TendenciaPuntoDto>>   TendenciaPipelineAsync(int dias = 30);
    Task<IEnumerable<TendenciaPuntoDto>>   TendenciaTicketsAsync(int dias = 30);
    Task<IEnumerable<FunnelEtapaDto>>      FunnelConversionAsync(DateTime? desde, DateTime? hasta, string? soloDe = null);
    Task<IEnumerable<TiempoEnEtapaDto>>    TiempoEnEtapaAsync(string? soloDe = null);
    Task<IEnumerable<AnomaliaDto>>         AnomaliasProspectosAsync(int dias = 60, decimal zUmbral = 2.0m);
    Task<decimal?>                          CsatPromedioAsync(int dias = 30, string? soloDe = null);
    Task<int>                                GenerarSnapshotHoyAsync();
}
