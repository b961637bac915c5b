using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Calendario;

/// <summary>
/// The two include flags choose the event sources independently.
/// </summary>
public interface ICalendarioService
{
    /// <summary>Obtiene eventos de actividades y/o citas en el rango de fechas dado.</summary>
    Task<IEnumerable<CalendarioEvento>> ListarEventosAsync(DateTime desde, DateTime hasta, bool incluirActividades, bool incluirReservas);
}
