/*
 * Declares a read-only agenda query.
 */
using EnlaceComercialPro.Services.Crm.Calendario;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Calendario;

/// <summary>Unifica actividades y reservas booking en una sola agenda (BD compartida; A→A→B).</summary>
public interface ICalendarioService
{
    /// <summary>
    /// The two booleans pick which sources are merged into the window from desde to hasta.
    /// </summary>
    Task<IEnumerable<CalendarioEvento>> ListarEventosAsync(DateTime desde, DateTime hasta,
        bool incluirActividades, bool incluirReservas, string? soloDe = null);
}
