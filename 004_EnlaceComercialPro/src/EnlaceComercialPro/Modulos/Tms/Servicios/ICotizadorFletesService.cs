/*
 * Prices a freight request, lists a state's cities as id-name pairs, and searches cities by text,
 * fifteen by default.
 */
using EnlaceComercialPro.Modulos.Integraciones.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>Cotización de fletes y búsqueda de ciudades.</summary>
public interface ICotizadorFletesService
{
    Task<CotizacionFleteResult> CotizarAsync(CotizacionFleteRequest req);
    Task<List<KeyValuePair<int, string>>> CiudadesDeEstadoAsync(string estado);
    Task<List<CiudadNac>> BuscarCiudadAsync(string q, int max = 15);
    Task<ConfiguracionTarifa> ProcesarConfiguracionAsync(string config);
    Task<TarifaRutaResultado> CalcularAsync(Microsoft.Data.SqlClient.SqlConnection cn, string cpOrigen, string cpDestino,
        string? colOrigen, string? colDestino, int anio, int mes, string? agrupacion, bool custodia = false);
}
