/*
 * Builds the CRM dashboard for the whole team or, when soloDe is given, for one assigned user,
 * running each section in turn and filling one DashboardCrmData. KPI counts and distributions come
 * from SQL through Dapper, ticket figures from ISoporteConsultasService, and open pipeline totals
 * from a ForecastService built over the same context. Each section sits in its own try/catch, so a
 * failure only adds the section name to Avisos and logs a warning while the remaining sections
 * still load.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using Dapper;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Soporte.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Dashboard;

public class DashboardCrmService : IDashboardCrmService
{
    private readonly ICrmDbContext _db;
    private readonly IForecastService _forecast;   // reutiliza el cálculo ponderado existente
    private readonly ILogger<DashboardCrmService> _log;
    private readonly ISoporteConsultasService _soporte;

    public DashboardCrmService(ICrmDbContext db, ILogger<DashboardCrmService> log, ISoporteConsultasService soporte)
    {
        _db = db;
        _log = log;
        _soporte = soporte;
        // The forecast service is created here from the same database context rather than
        // injected.
        _forecast = new ForecastService(db);
    }

    // Un fallo parcial no debe tumbar el panel completo: cada bloque se protege por separado.
    private void Aviso(DashboardCrmData data, string seccion, Exception ex)
    {
        // Avisos receives only the section label; the exception detail goes only to the log.
        data.Avisos.Add(seccion);
        _log.LogWarning(ex, "No se pudo cargar la sección {Seccion} del dashboard CRM", seccion);
    }

    public async Task<DashboardCrmData> GetDashboardAsync(string? soloDe = null, int diasGanado = 30)
    {
        // Values outside 1 to 365 fall back to 365, so both 0 and 400 become a one-year window,
        // while 30 stays 30.
        if (diasGanado < 1 || diasGanado > 365) diasGanado = 365;
        // This one connection serves every SQL section in order and is disposed when the method
        // returns.
        using var con = _db.OpenConnection();
        // A null soloDe means the team view; any other value filters every section by that user.
        var data = new DashboardCrmData { EsGerencia = soloDe == null };

        // Prospectos e indicadores: suma de lo ganado en el rango.
        try
        {
            // Only closings within the last diasGanado days count. SUM over zero matching rows
            // yields NULL, so the won count and value are read as nullable and turned into 0.
            const string sqlProsp = @"SELECT
                (SELECT COUNT(*) FROM crm_clientes WHERE (@soloDe IS NULL OR UsuarioAsignado = @soloDe)) AS TotalClientes,
                (SELECT SUM(CASE WHEN FechaCierre >= DATEADD(day, -@diasGanado, GETUTCDATE())
                             THEN 1 ELSE 0 END)
                   FROM crm_oportunidades WHERE Estado = 'Ganada'
                    AND (@soloDe IS NULL OR UsuarioAsignado = @soloDe)) AS GanadosUltimoMes,
                (SELECT SUM(CASE WHEN FechaCierre >= DATEADD(day, -@diasGanado, GETUTCDATE())
                             THEN MontoCierreReal ELSE 0 END)
                   FROM crm_oportunidades WHERE Estado = 'Ganada'
                    AND (@soloDe IS NULL OR UsuarioAsignado = @soloDe)) AS ValorGanadoUltimoMes;";
            var prosp = await con.QueryFirstOrDefaultAsync<(int TotalClientes, int? GanadosUltimoMes, decimal? ValorGanadoUltimoMes)>(sqlProsp, new { soloDe, diasGanado });
            data.Kpis.TotalProspectos = prosp.TotalClientes;
            data.Kpis.GanadosUltimoMes = prosp.GanadosUltimoMes ?? 0;
            data.Kpis.ValorGanadoUltimoMes = prosp.ValorGanadoUltimoMes ?? 0;
        }
        catch (Exception ex) { Aviso(data, "prospectos y resultados", ex); }

        // Tickets (soporte embebido): conteos desde la BD de la app.
        try
        {
            var rt = await _soporte.ResumenTicketsAsync(soloDe);
            data.Kpis.TicketsAbiertos = rt.Abiertos;
            data.Kpis.TicketsResueltosHoy = rt.ResueltosHoy;
        }
        catch (Exception ex) { Aviso(data, "tickets", ex); }

        // Actividades
        try
        {
            const string sqlAct = @"SELECT
                SUM(CASE WHEN Estado = 'Pendiente' THEN 1 ELSE 0 END) AS ActividadesPendientes,
                SUM(CASE WHEN Estado = 'Pendiente'
                          AND FechaVencimiento < GETUTCDATE()
                         THEN 1 ELSE 0 END) AS ActividadesVencidas
              FROM crm_actividades WHERE (@soloDe IS NULL OR UsuarioResponsable = @soloDe);";
            // With no matching activities both sums are NULL, hence the fallback to 0. Overdue
            // means still Pendiente with a due date before the current UTC time.
            var act = await con.QueryFirstOrDefaultAsync<(int? ActividadesPendientes, int? ActividadesVencidas)>(sqlAct, new { soloDe });
            data.Kpis.ActividadesPendientes = act.ActividadesPendientes ?? 0;
            data.Kpis.ActividadesVencidas = act.ActividadesVencidas ?? 0;
        }
        catch (Exception ex) { Aviso(data, "actividades", ex); }

        // Pipeline y forecast: se reutiliza el cálculo ponderado por probabilidad.
        try
        {
            var totales = await _forecast.TotalesAsync(soloDe);
            data.Kpis.PipelineValor = totales.MontoAbierto;
            data.Kpis.PipelineForecast = totales.Ponderado;
            data.Kpis.ProspectosAbiertos = totales.Abiertos;
        }
        catch (Exception ex) { Aviso(data, "pipeline y forecast", ex); }

        // Distribuciones y ranking
        try
        {
            // Valor weights each open deal by its probability, so an estimate of 10000 at 40 adds
            // 4000. Dividing by 100.0 keeps the fraction, and grouping by Orden keeps the stages
            // in pipeline order.
            data.PipelinePorEtapa = (await con.QueryAsync<EtapaConteo>(@"SELECT s.Nombre AS Etapa, COUNT(*) AS Conteo,
                SUM(o.MontoEstimado * o.Probabilidad / 100.0) AS Valor
              FROM crm_oportunidades o JOIN crm_etapas_pipeline s ON s.Id = o.EtapaPipelineId
              WHERE o.Estado = 'Abierta'
                AND (@soloDe IS NULL OR o.UsuarioAsignado = @soloDe)
              GROUP BY s.Orden, s.Nombre ORDER BY s.Orden;", new { soloDe })).ToList();
        }
        catch (Exception ex) { Aviso(data, "pipeline por etapa", ex); }

        try
        {
            var tkEst = await _soporte.TicketsPorEstadoAsync(soloDe);
            data.TicketsPorEstado = tkEst.Select(x => new EstadoConteo { Estado = x.Estado, Conteo = x.Conteo }).ToList();
        }
        catch (Exception ex) { Aviso(data, "tickets por estado", ex); }

        try
        {
            // Style 23 renders the date as yyyy-MM-dd, so sorting by the text is chronological.
            // The filter has only a lower bound, so future due dates are included too.
            data.ActividadesPorDia = (await con.QueryAsync<DiaConteo>(@"SELECT CONVERT(varchar(10), FechaVencimiento, 23) AS Dia, COUNT(*) AS Conteo
              FROM crm_actividades
              WHERE FechaVencimiento >= DATEADD(day, -7, GETUTCDATE())
                AND (@soloDe IS NULL OR UsuarioResponsable = @soloDe)
              GROUP BY CONVERT(varchar(10), FechaVencimiento, 23)
              ORDER BY Dia;", new { soloDe })).ToList();
        }
        catch (Exception ex)
        {
            // On failure the list becomes seven zero-count days. Range(0,7).Reverse yields 6 down
            // to 0, so the first entry is six days ago and the last is today in UTC.
            Aviso(data, "actividades por día", ex);
            // Rellenar los 7 días a cero para que la tabla no dependa de esa consulta.
            data.ActividadesPorDia = Enumerable.Range(0, 7).Reverse()
                .Select(n => new DiaConteo { Dia = DateTime.UtcNow.Date.AddDays(-n).ToString("yyyy-MM-dd"), Conteo = 0 })
                .ToList();
        }

        // The ranking is built only for the team view. It covers wins from the last 30 days
        // regardless of diasGanado and keeps the top 5 by value, then by count.
        if (soloDe == null)
        {
            try
            {
                data.TopVendedores = (await con.QueryAsync<VendedorRanking>(@"SELECT o.UsuarioAsignado AS Vendedor,
                    COUNT(*) AS Ganados, SUM(o.MontoCierreReal) AS Valor
                  FROM crm_oportunidades o
                  WHERE o.Estado = 'Ganada' AND o.FechaCierre >= DATEADD(day, -30, GETUTCDATE())
                  GROUP BY o.UsuarioAsignado
                  ORDER BY Valor DESC, Ganados DESC
                  OFFSET 0 ROWS FETCH NEXT 5 ROWS ONLY;")).ToList();
            }
            catch (Exception ex) { Aviso(data, "ranking", ex); }
        }

        return data;
    }
}
