/*
 * Declares the single search call behind the topbar box, returning ResultadoBusquedaDto items.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Busqueda;

/// <summary>
/// Buscador global rápido (omnibox). Busca una cadena en varias entidades a la
/// vez y devuelve los mejores aciertos por entidad. Lo usa el cuadro de
/// búsqueda del topbar y respeta el acceso por operador (RLS).
/// </summary>
public interface IBusquedaGlobalService
{
    /// <summary>
    /// topPorEntidad defaults to 5, so with three entities a call returns at most 15 hits. soloDe
    /// and soloDePv are separate optional filters, both null by default.
    /// </summary>
    Task<IEnumerable<ResultadoBusquedaDto>> BuscarAsync(
        string termino, int topPorEntidad = 5, string? soloDe = null, string? soloDePv = null);
}
