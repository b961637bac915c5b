/*
 * Declares the forecast contract: per-seller forecasts and a single user's forecast over a date
 * range, reading and saving per-stage probabilities keyed by stage name, and totals filtered by an
 * optional soloDe value.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public interface IForecastService
{
    Task<IEnumerable<ForecastVendedorDto>> ForecastPorVendedorAsync(DateTime desde, DateTime hasta);
    Task<ForecastVendedorDto> ForecastUsuarioAsync(string usuario, DateTime desde, DateTime hasta);
    Task<IDictionary<string, int>> GetProbabilidadesAsync();
    Task GuardarProbabilidadAsync(string etapa, int probabilidad);
    Task<ForecastTotales> TotalesAsync(string? soloDe);
}
