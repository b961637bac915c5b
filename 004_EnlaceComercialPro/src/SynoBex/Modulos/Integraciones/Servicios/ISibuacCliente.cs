/*
 * Contract for route quoting: a route query, the cities of a state as id-name pairs, and a city
 * search capped at 20 results by default.
 */
using EnlaceComercialPro.Modulos.Integraciones.Modelos;

namespace EnlaceComercialPro.Modulos.Integraciones.Servicios;

public interface ISibuacCliente
{
    Task<ConsultaRutaSibuac> RutaAsync(SolicitudRutaSibuac req);
    Task<List<KeyValuePair<int, string>>> CiudadesDeEstadoAsync(string estado);
    Task<List<CiudadNac>> BuscarCiudadAsync(string q, int max = 20);
}
