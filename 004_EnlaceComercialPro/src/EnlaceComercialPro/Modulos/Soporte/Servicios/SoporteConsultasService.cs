/*
 * Runs the support area's read-only queries, each on its own connection opened from the shared
 * context and disposed when the method ends. Scalar and typed results are read straight through
 * Dapper, while the reports and the per-company lists come back as untyped rows from Despacho.ConsultarFilasAsync.
 * Several methods wrap individual queries in empty catch blocks, so a failing query leaves its
 * fields at their defaults or yields an empty list instead of failing the whole call. Methods
 * share no state beyond the context and need no particular call order.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

/// <summary>Implementación de <see cref="ISoporteConsultasService"/>.</summary>
public sealed class SoporteConsultasService : ISoporteConsultasService
{
    /// <summary>
    /// Connection source for every method; nothing else is kept between calls, so concurrent calls
    /// never share a connection.
    /// </summary>
    private readonly ICrmDbContext _db;
    private const string EstadosAbiertos = "('NUEVO','EN_PROCESO','EN_ESPERA_CLIENTE','ESPERA')";

    public SoporteConsultasService(ICrmDbContext db)
    {
        _db = db;
    }

    /// <summary>
    /// Concatenates up to three result sets in a fixed order: the first query is filtered by soloDe
    /// and also receives the trimmed search term, while the other two are filtered by soloDePv.
    /// </summary>
    public async Task<IReadOnlyList<SoporteResultadoBusqueda>> BuscarAsync(string like, string termino,
        int topPorEntidad, string? soloDe, string? soloDePv)
    {
        using var cn = _db.OpenConnection();
        var resultados = new List<SoporteResultadoBusqueda>();
        // This first query has no catch, so any exception from it fails the whole search.
        resultados.AddRange(await cn.QueryAsync<SoporteResultadoBusqueda>(nsj.dltz(14528),
            new { q = like, qOriginal = termino.Trim(), n = topPorEntidad, soloDe }));
        // If this query or the next one throws, its rows are simply left out and the search still
        // returns whatever was gathered before it.
        try
        {
            resultados.AddRange(await cn.QueryAsync<SoporteResultadoBusqueda>(nsj.dltz(14529),
                new { q = like, n = topPorEntidad, soloDePv }));
        }
        catch
        {
        }

        try
        {
            resultados.AddRange(await cn.QueryAsync<SoporteResultadoBusqueda>(nsj.dltz(14530),
                new { q = like, n = topPorEntidad, soloDePv }));
        }
        catch
        {
        }

        return resultados;
    }

    public async Task<SoporteResumenTickets> ResumenTicketsAsync(string? soloDe)
    {
        using var cn = _db.OpenConnection();
        // With no row, the default tuple is (null, null), so both counts become 0 rather than
        // throwing.
        var conteo = await cn.QueryFirstOrDefaultAsync<(int?, int?)>(nsj.dltz(14556), new { soloDe });
        return new SoporteResumenTickets { Abiertos = conteo.Item1 ?? 0, ResueltosHoy = conteo.Item2 ?? 0 };
    }

    public async Task<IReadOnlyList<SoporteConteoEstado>> TicketsPorEstadoAsync(string? soloDe)
    {
        using var cn = _db.OpenConnection();
        return (await cn.QueryAsync<SoporteConteoEstado>(nsj.dltz(14558), new { soloDe })).ToList();
    }

    public async Task<IEnumerable<object>> ReporteTicketsPorAgenteAsync(DateTime? desde, DateTime? hasta, string? soloDe)
    {
        using var cn = _db.OpenConnection();
        // The dates are passed through unchanged, including null, so any open-ended range handling
        // is left to the query.
        return await Despacho.ConsultarFilasAsync(cn, nsj.dltz(14551), new { desde, hasta, soloDe }, null, null, null, 0);
    }

    public async Task<IEnumerable<object>> ReporteTicketsPorNivelEstadoAsync(string? soloDe)
    {
        using var cn = _db.OpenConnection();
        return await Despacho.ConsultarFilasAsync(cn, nsj.dltz(14552), new { soloDe }, null, null, null, 0);
    }

    public async Task<IEnumerable<object>> ReporteLicenciasPorVencerAsync(int diasUmbral, string? soloDe)
    {
        using var cn = _db.OpenConnection();
        return await Despacho.ConsultarFilasAsync(cn, nsj.dltz(14550), new { dias = diasUmbral, soloDe }, null, null, null, 0);
    }

    public async Task<decimal?> CsatPromedioAsync(int dias, string? soloDe)
    {
        using var cn = _db.OpenConnection();
        // Yields null when the query returns no row or a database null, so callers must handle a
        // missing average.
        return await cn.ExecuteScalarAsync<decimal?>(nsj.dltz(14543), new { d = dias, soloDe });
    }

    public async Task<(int Abiertos, int Cerrados)> ConteoTicketsSnapshotAsync(DateTime dia)
    {
        using var cn = _db.OpenConnection();
        var creados = await cn.ExecuteScalarAsync<int>(nsj.dltz(14541));
        // dia.Date drops the time part, so 15:30 on a given day is sent as midnight of that day;
        // the created count above takes no parameters, so dia only affects the resolved count.
        var resueltos = await cn.ExecuteScalarAsync<int>(nsj.dltz(14542), new { h = dia.Date });
        return (creados, resueltos);
    }

    public async Task<int?> ProspectoDeTicketAsync(int idTicket)
    {
        using var cn = _db.OpenConnection();
        return await cn.ExecuteScalarAsync<int?>(nsj.dltz(14549), new { id = idTicket });
    }

    public async Task<IReadOnlyList<int>> LicenciasDeLaEmpresaDelProspectoAsync(int idProspecto, IReadOnlyCollection<int> idsLicencia)
    {
        // A null or empty id set returns an empty list without opening a connection.
        if (idsLicencia == null || idsLicencia.Count == 0)
            return Array.Empty<int>();
        using var cn = _db.OpenConnection();
        // Dapper expands the array into one parameter per element, so a larger id set means more
        // parameters in the command.
        return (await cn.QueryAsync<int>(nsj.dltz(14547), new { prosp = idProspecto, ids = idsLicencia.ToArray() })).ToList();
    }

    public async Task<IReadOnlyDictionary<string, DateTime>> UltimoCorreoRecibidoPorRemitenteAsync(
        IReadOnlyCollection<string> correos)
    {
        var emails = (correos ?? Array.Empty<string>()).Where(x => !Despacho.ReglaTexto(x, 1))
            .Select(x => x.Trim().ToLowerInvariant()).Distinct().ToArray();
        var resultado = new Dictionary<string, DateTime>();
        if (emails.Length == 0)
            return resultado;
        using var cn = _db.OpenConnection();
        // If this check returns 0, the method returns an empty dictionary without running the
        // lookup.
        var existe = await cn.ExecuteScalarAsync<int>(nsj.dltz(14560));
        if (existe == 0)
            return resultado;
        // Addresses are sent in chunks of the size given by nsh.dltr, each chunk becoming an
        // expanded list parameter; with 250 addresses and a chunk size of 100, three queries run.
        foreach (var lote in emails.Chunk((int)nsh.dltr(5343)))
        {
            var filas = await cn.QueryAsync<(string RemitenteEmail, DateTime RecibidoEn)>(nsj.dltz(14561),
                new { lote });
            foreach (var fila in filas)
                resultado[fila.RemitenteEmail] = fila.RecibidoEn;
        }

        return resultado;
    }

    public async Task<SoporteResumenEmpresa> ResumenEmpresaAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        var resumen = new SoporteResumenEmpresa();
        var p = new { id = idEmpresa };
        resumen.LicenciasVigentes = await cn.ExecuteScalarAsync<int>(nsj.dltz(14553), p);
        // Only the policy count is guarded here; a failure in the licence or ticket count still
        // throws out of the method.
        try
        {
            resumen.PolizasActivas = await cn.ExecuteScalarAsync<int>(nsj.dltz(14554), p);
        }
        catch
        {
            resumen.PolizasActivas = 0;
        }

        resumen.TicketsAbiertos = await cn.ExecuteScalarAsync<int>(nsj.dltz(14555), p);
        return resumen;
    }

    public async Task<SoporteCockpitEmpresa> CockpitEmpresaAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        var cockpit = new SoporteCockpitEmpresa();
        var p = new { id = idEmpresa };
        // Licence, policy and ticket figures are loaded in three independent groups; within a
        // group, a failure part-way keeps the values already assigned and leaves the rest at their
        // defaults.
        try
        {
            cockpit.LicenciasActivas = await cn.ExecuteScalarAsync<int>(nsj.dltz(14531), p);
            cockpit.LicenciasPorVencer30 = await cn.ExecuteScalarAsync<int>(nsj.dltz(14532), p);
            cockpit.LicenciasPorRenovar =
                (await cn.QueryAsync<SoporteLicenciaPorRenovar>(nsj.dltz(14533), p)).ToList();
        }
        catch
        {
        }

        try
        {
            cockpit.PolizasActivas = await cn.ExecuteScalarAsync<int>(nsj.dltz(14534), p);
            cockpit.PolizasPorVencer30 = await cn.ExecuteScalarAsync<int>(nsj.dltz(14535), p);
            cockpit.PolizasPorRenovar =
                (await cn.QueryAsync<SoportePolizaPorRenovar>(nsj.dltz(14536), p)).ToList();
        }
        catch
        {
        }

        // Ticket figures are queried only for a positive company id; for 0 or negative ids they
        // keep their defaults.
        if (idEmpresa > 0)
        {
            try
            {
                cockpit.TicketsAbiertos = await cn.ExecuteScalarAsync<int>(nsj.dltz(14537), p);
                cockpit.TicketsUrgentes = await cn.ExecuteScalarAsync<int>(nsj.dltz(14538), p);
                cockpit.TicketsUrgentesAbiertos =
                    (await cn.QueryAsync<SoporteTicketUrgente>(nsj.dltz(14539), p)).ToList();
            }
            catch
            {
            }
        }

        return cockpit;
    }

    public async Task<SoporteValorEmpresa> ValorEmpresaAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        var valor = new SoporteValorEmpresa();
        var p = new { id = idEmpresa };
        try
        {
            // A non-nullable tuple means no row yields (0, 0, 0) for recurring value, count and
            // 90-day renewal value; a thrown error leaves the licence fields at their defaults,
            // and the policy block below runs either way.
            var fila = await cn.QueryFirstOrDefaultAsync<(decimal, int, decimal)>(nsj.dltz(14562), p);
            valor.MrrLicencias = fila.Item1;
            valor.LicenciasVigentes = fila.Item2;
            valor.RenovacionLicencias90 = fila.Item3;
        }
        catch
        {
        }

        try
        {
            var fila = await cn.QueryFirstOrDefaultAsync<(decimal, int, decimal)>(nsj.dltz(14563), p);
            valor.MrrPolizas = fila.Item1;
            valor.PolizasVigentes = fila.Item2;
            valor.RenovacionPolizas90 = fila.Item3;
        }
        catch
        {
        }

        return valor;
    }

    public async Task<IEnumerable<object>> LicenciasDeEmpresaAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        return await Despacho.ConsultarFilasAsync(cn, nsj.dltz(14546), new { id = idEmpresa }, null, null, null, 0);
    }

    public async Task<IEnumerable<object>> PolizasDeEmpresaAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        // Si la consulta falla en este entorno → [].
        try
        {
            // Any exception from the query becomes an empty list.
            return await Despacho.ConsultarFilasAsync(cn, nsj.dltz(14548), new { id = idEmpresa }, null, null, null, 0);
        }
        catch
        {
            return Array.Empty<object>();
        }
    }

    public async Task<IEnumerable<object>> TicketsDeEmpresaAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        // Si la consulta falla en este entorno devolvemos [] en vez de romper la pestaña.
        try
        {
            // Any exception from the query becomes an empty list, the same pattern used for
            // policies.
            return await Despacho.ConsultarFilasAsync(cn, nsj.dltz(14557), new { id = idEmpresa }, null, null, null, 0);
        }
        catch
        {
            return Array.Empty<object>();
        }
    }

    public async Task<(int Licencias, int Polizas)> ConteoLicenciasPolizasDeEmpresaAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        var p = new { id = idEmpresa };
        // QueryFirstAsync throws when the query returns no row, so an empty result surfaces as an
        // exception rather than as zero counts.
        var conteo = await cn.QueryFirstAsync<(int, int)>(nsj.dltz(14540), p);
        return conteo;
    }

    public async Task<IReadOnlyList<EventoTimeline>> TimelineEmpresaAsync(int idEmpresa, int limite)
    {
        using var cn = _db.OpenConnection();
        return (await cn.QueryAsync<EventoTimeline>(nsj.dltz(14559), new
        {
            idEmpresa,
            limite
        })).ToList();
    }

    public async Task<IReadOnlyList<int>> EmpresasConLicenciaPorVencerAsync(int dias)
    {
        using var cn = _db.OpenConnection();
        // When this check returns 0 the method returns null instead of a list, so callers have to
        // test for null before iterating.
        var existe = await cn.ExecuteScalarAsync<int>(nsj.dltz(14544));
        if (existe == 0)
            return null!;
        return (await cn.QueryAsync<int>(nsj.dltz(14545), new
        {
            porVencerDias = dias
        })).ToList();
    }
}
