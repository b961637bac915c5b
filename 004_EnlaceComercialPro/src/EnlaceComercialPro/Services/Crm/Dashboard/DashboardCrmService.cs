/*
 * Builds the CRM dashboard by running several independent SQL Server queries over one connection,
 * one each for the prospect, help-desk ticket and activity KPIs, plus a weighted forecast,
 * pipeline and ticket breakdowns, a seven-day activity series and a top-seller ranking. Each block
 * sits in its own try with a catch that discards the error, so a missing table or failed query
 * leaves that part of DashboardCrmData at whatever it already held while the rest still fills in.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Services.Crm.Dashboard;

public class DashboardCrmService : IDashboardCrmService
{
    private readonly ICrmDbContext _db;
    public DashboardCrmService(ICrmDbContext db) { _db = db; }

    public async Task<DashboardCrmData> GetDashboardAsync()
    {
        // One connection serves every query below in sequence and is disposed when the method
        // returns.
        using var c = _db.OpenConnection();
        var data = new DashboardCrmData();

        // KPIs
        try
        {
            // COUNT(*) returns one row even on an empty table. The 30-day won figures are filtered
            // on FechaRegistro, not on a close date.
            var row = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT
                        COUNT(*) AS TotalProspectos,
                        ISNULL(SUM(CASE WHEN Estatus NOT IN ('GANADO','PERDIDO') THEN ValorEstimado ELSE 0 END), 0) AS PipelineValor,
                        SUM(CASE WHEN Estatus = 'GANADO' AND FechaRegistro >= DATEADD(DAY, -30, GETDATE()) THEN 1 ELSE 0 END) AS GanadosUltimoMes,
                        ISNULL(SUM(CASE WHEN Estatus = 'GANADO' AND FechaRegistro >= DATEADD(DAY, -30, GETDATE()) THEN ValorEstimado ELSE 0 END), 0) AS ValorGanadoUltimoMes
                    FROM ECRMP_Prospectos");
            if (row != null)
            {
                data.Kpis.TotalProspectos = (int)row.TotalProspectos;
                data.Kpis.PipelineValor = (decimal)row.PipelineValor;
                // SUM over zero rows yields NULL, so the dynamic value falls back to 0 before the
                // cast.
                data.Kpis.GanadosUltimoMes = (int)(row.GanadosUltimoMes ?? 0);
                data.Kpis.ValorGanadoUltimoMes = (decimal)row.ValorGanadoUltimoMes;
            }
        }
        catch { /* Si la tabla no existe aún, mostramos ceros */ }

        try
        {
            // Open tickets are any state other than CERRADO, CANCELADO or RESUELTO. Resolved today
            // means RESUELTO with a FechaCreacion on today's date.
            var row = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT
                        SUM(CASE WHEN Estado NOT IN ('CERRADO','CANCELADO','RESUELTO') THEN 1 ELSE 0 END) AS TicketsAbiertos,
                        SUM(CASE WHEN Estado = 'RESUELTO' AND CAST(FechaCreacion AS DATE) = CAST(GETDATE() AS DATE) THEN 1 ELSE 0 END) AS TicketsResueltosHoy
                    FROM ECRMP_HelpDesk_Tickets");
            if (row != null)
            {
                data.Kpis.TicketsAbiertos = (int)(row.TicketsAbiertos ?? 0);
                data.Kpis.TicketsResueltosHoy = (int)(row.TicketsResueltosHoy ?? 0);
            }
        }
        catch { }

        try
        {
            var row = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT
                        SUM(CASE WHEN Completado = 0 THEN 1 ELSE 0 END) AS ActividadesPendientes,
                        SUM(CASE WHEN Completado = 0 AND FechaProgramada < GETDATE() THEN 1 ELSE 0 END) AS ActividadesVencidas
                    FROM ECRMP_Actividades");
            if (row != null)
            {
                data.Kpis.ActividadesPendientes = (int)(row.ActividadesPendientes ?? 0);
                data.Kpis.ActividadesVencidas = (int)(row.ActividadesVencidas ?? 0);
            }
        }
        catch { }

        // Forecast ponderado por etapa
        try
        {
            // Win probability per stage. Stages missing from this map are weighted at 0.2 in the
            // sum below.
            var pondMap = new Dictionary<string, decimal>
                {
                    { "NUEVO", 0.10m },
                    { "EN_CONTACTO", 0.30m },
                    { "EN_NEGOCIACION", 0.60m },
                    { "GANADO", 1.00m },
                    { "PERDIDO", 0m },
                };
            // Returns one summed value per stage, and only for stages other than GANADO and
            // PERDIDO.
            var prospectos = await c.QueryAsync<(string Estatus, decimal Valor)>(@"
                    SELECT ISNULL(Estatus, 'NUEVO') AS Estatus, ISNULL(SUM(ValorEstimado), 0) AS Valor
                    FROM ECRMP_Prospectos
                    WHERE Estatus NOT IN ('GANADO','PERDIDO')
                    GROUP BY Estatus");
            // Weighted total, e.g. EN_CONTACTO at 1000 and NEGOCIO_X at 500 gives 1000×0.30 +
            // 500×0.2 = 400.
            data.Kpis.PipelineForecast = prospectos.Sum(p => p.Valor * (pondMap.TryGetValue(p.Estatus, out var pond) ? pond : 0.2m));
        }
        catch { }

        // Pipeline por etapa
        try
        {
            // Counts every stage, closed ones included. A NULL status is grouped and labelled as
            // NUEVO.
            data.PipelinePorEtapa = (await c.QueryAsync<EtapaConteo>(@"
                    SELECT ISNULL(Estatus, 'NUEVO') AS Etapa, COUNT(*) AS Conteo, ISNULL(SUM(ValorEstimado), 0) AS Valor
                    FROM ECRMP_Prospectos
                    GROUP BY Estatus
                    ORDER BY Conteo DESC")).ToList();
        }
        catch { }

        // Tickets por estado
        try
        {
            data.TicketsPorEstado = (await c.QueryAsync<EstadoConteo>(@"
                    SELECT Estado, COUNT(*) AS Conteo
                    FROM ECRMP_HelpDesk_Tickets
                    GROUP BY Estado
                    ORDER BY Conteo DESC")).ToList();
        }
        catch { }

        // Actividades por día (últimos 7 días)
        try
        {
            // The CTE yields seven dates, today minus 6 through today. The LEFT JOIN keeps days
            // with no activities, and COUNT of IdActividad gives 0 for them. Labels are dd/MM,
            // oldest first.
            data.ActividadesPorDia = (await c.QueryAsync<DiaConteo>(@"
                    ;WITH Dias AS (
                        SELECT CAST(DATEADD(DAY, -n, GETDATE()) AS DATE) AS d
                        FROM (VALUES (6),(5),(4),(3),(2),(1),(0)) t(n)
                    )
                    SELECT FORMAT(d.d, 'dd/MM') AS Dia, ISNULL(COUNT(a.IdActividad), 0) AS Conteo
                    FROM Dias d
                    LEFT JOIN ECRMP_Actividades a ON CAST(a.FechaProgramada AS DATE) = d.d
                    GROUP BY d.d
                    ORDER BY d.d")).ToList();
        }
        catch
        {
            // Reverse turns 0..6 into 6..0, so the fallback produces the same seven oldest-first
            // labels, each with a count of zero.
            data.ActividadesPorDia = Enumerable.Range(0, 7).Reverse()
                .Select(n =>
                {
                    var dia = new DiaConteo();
                    var d = DateTime.Now.AddDays(-n); dia.Dia = d.ToString("dd/MM"); dia.Conteo = 0;
                    return dia;
                }).ToList();
        }

        // Top 5 vendedores por ganados últimos 12 meses
        try
        {
            // Won prospects from the last 365 days are grouped by assignee, with NULL shown as
            // '(sin asignar)'. The five highest by total value are kept.
            data.TopVendedores = (await c.QueryAsync<VendedorRanking>(@"
                    SELECT TOP 5
                        ISNULL(AsignadoA, '(sin asignar)') AS Vendedor,
                        COUNT(*) AS Ganados,
                        ISNULL(SUM(ValorEstimado), 0) AS Valor
                    FROM ECRMP_Prospectos
                    WHERE Estatus = 'GANADO' AND FechaRegistro >= DATEADD(DAY, -365, GETDATE())
                    GROUP BY AsignadoA
                    ORDER BY Valor DESC")).ToList();
        }
        catch { }

        return data;
    }
}
