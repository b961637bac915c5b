/*
 * Searches every entity kind for one term, with topPorEntidad (default 5) as the per-entity count.
 */
using System.Data.Common;
using Dapper;

namespace EnlaceComercialPro.Services.Crm.Busqueda;

public interface IBusquedaGlobalService
{
    Task<IEnumerable<ResultadoBusquedaDto>> BuscarAsync(string termino, int topPorEntidad = 5);
}
