/*
 * Produces CRM report figures from SQL Server through Dapper, and saves a daily snapshot of them.
 * The two trend series read back the snapshot rows that GenerarSnapshotHoyAsync writes into
 * CrmReporteDia, so a day with no snapshot shows as zero. The funnel, time-in-stage and anomaly
 * reports read CrmProspecto directly, and each leaves out prospects that carry one fixed
 * sistemaOrigen value with a zero or null sistemaOrigenId. Ticket counts and CSAT come from the
 * support service. Each method opens and disposes its own connection, so the methods share no
 * state and can be called in any order.
 */
using EnlaceComercialPro.Services.Crm.Reportes;
using EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;
using EnlaceComercialPro.Services.Crm;
using System.Linq;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;

public class ReportesAvanzadosService : IReportesAvanzadosService
{
    /// <summary>
    /// Source of connections. Each method opens one with a using declaration and disposes it when
    /// the method returns.
    /// </summary>
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Support-side queries. The CSAT average and the ticket counts for the snapshot are delegated
    /// to this service.
    /// </summary>
    private readonly EnlaceComercialPro.Modulos.Soporte.Servicios.ISoporteConsultasService _soporte;

    public ReportesAvanzadosService(ICrmDbContext db, EnlaceComercialPro.Modulos.Soporte.Servicios.ISoporteConsultasService soporte)
    {
        _db = db;
        _soporte = soporte;
    }

    /// <summary>
    /// Serie diaria del valor total del pipeline.
    /// </summary>
    public async Task<IEnumerable<TendenciaPuntoDto>> TendenciaPipelineAsync(int dias = 30)
    {
        // The SQL builds a temp table with one row for each of the last @d days, today included,
        // and returns the days in ascending order. When dias is 0 or negative, the loop never runs
        // and the series is empty. Days with no CrmReporteDia row get 0 from the ISNULL. Fecha is
        // formatted as dd/MM after sorting, so the year is dropped from the output.
        using var conn = _db.OpenConnection();
        const string sql = @"
DROP TABLE IF EXISTS #rango;
CREATE TABLE #rango (Fecha DATE NOT NULL);
DECLARE @n INT = 0;
WHILE @n < @d
BEGIN
    INSERT INTO #rango VALUES (DATEADD(DAY, -@n, CAST(GETDATE() AS DATE)));
    SET @n = @n + 1;
END;

SELECT
    FORMAT(r.Fecha, 'dd/MM') AS Fecha,
    ISNULL((
        SELECT SUM(s.PipelineTotal)
        FROM CrmReporteDia s
        WHERE CAST(s.Fecha AS DATE) = r.Fecha
    ), 0) AS Valor
FROM #rango r
ORDER BY r.Fecha ASC;";
        return await conn.QueryAsync<TendenciaPuntoDto>(sql, new { d = dias });
    }

    /// <summary>
    /// Serie diaria de tickets abiertos.
    /// </summary>
    public async Task<IEnumerable<TendenciaPuntoDto>> TendenciaTicketsAsync(int dias = 30)
    {
        // Same day range and zero-fill as the pipeline trend, but it sums TicketsAbiertos from the
        // stored snapshots.
        using var conn = _db.OpenConnection();
        const string sql = @"
DROP TABLE IF EXISTS #rango;
CREATE TABLE #rango (Fecha DATE NOT NULL);
DECLARE @n INT = 0;
WHILE @n < @d
BEGIN
    INSERT INTO #rango VALUES (DATEADD(DAY, -@n, CAST(GETDATE() AS DATE)));
    SET @n = @n + 1;
END;

SELECT
    FORMAT(r.Fecha, 'dd/MM') AS Fecha,
    ISNULL((
        SELECT SUM(s.TicketsAbiertos)
        FROM CrmReporteDia s
        WHERE CAST(s.Fecha AS DATE) = r.Fecha
    ), 0) AS Valor
FROM #rango r
ORDER BY r.Fecha ASC;";
        return await conn.QueryAsync<TendenciaPuntoDto>(sql, new { d = dias });
    }

    /// <summary>
    /// Conversión acumulada por etapa del embudo.
    /// Opcionalmente filtra por rango de FechaAlta y por creador.
    /// </summary>
    public async Task<IEnumerable<FunnelEtapaDto>> FunnelConversionAsync(DateTime? desde, DateTime? hasta, string? soloDe = null)
    {
        // Active stages are grouped by their trimmed code and returned by their order. A null code
        // becomes 'SIN ETAPA', and a null order becomes 999.
        using var conn = _db.OpenConnection();
        const string sqlEtapas = @"
SELECT ISNULL(LTRIM(RTRIM(etapa)), 'SIN ETAPA') AS Etapa,
       ISNULL(MIN(nombre), 'SIN ETAPA')        AS Nombre,
       MIN(ISNULL(orden, 999)) AS Orden
FROM CrmEtapa WHERE activo = 1
GROUP BY ISNULL(LTRIM(RTRIM(etapa)), 'SIN ETAPA')
ORDER BY MIN(ISNULL(orden, 999));";

        var etapas = await conn.QueryAsync<(string Etapa, string Nombre, int Orden)>(sqlEtapas);
        var etapasList = etapas.ToList();

        // With configured stages, the funnel is cumulative: a stage counts every prospect whose
        // stage order is equal to or later than its own.
        if (etapasList.Count > 0)
        {
            const string sqlConteoEtapa = @"
SELECT e.Orden AS Orden, COUNT(*) AS Cantidad
FROM CrmProspecto p
LEFT JOIN (
    SELECT LTRIM(RTRIM(etapa)) AS Etapa, MIN(ISNULL(orden, 999)) AS Orden
    FROM CrmEtapa WHERE activo = 1
    GROUP BY LTRIM(RTRIM(etapa))
) e ON e.Etapa = LTRIM(RTRIM(p.etapa))
WHERE (@Desde IS NULL OR p.fechaAlta >= CONVERT(DATETIME, @Desde, 120))
  AND (@Hasta IS NULL OR p.fechaAlta <= CONVERT(DATETIME, @Hasta, 120))
  AND (@SoloDe IS NULL OR p.creadoPor = @SoloDe)
  AND NOT (ISNULL(p.sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(p.sistemaOrigenId,0) = 0)
GROUP BY e.Orden;";

            // Prospects whose stage matches no active stage come back with a null Orden. The loop
            // below treats them as belonging to the first stage's order.
            var conteoBruto = await conn.QueryAsync<(int? Orden, int Cantidad)>(sqlConteoEtapa,
                new { desde, hasta, soloDe });
            var conteo = conteoBruto.ToList();

            // The order of the first row returned, the lowest, is the reference point. Any stage at
            // or before it always gets the full total.
            var primerOrden = etapasList[0].Orden;
            int totalDos = conteo.Sum(c => c.Item2);
            var resFull = new List<FunnelEtapaDto>();
            int anterior = totalDos;
            foreach (var et in etapasList)
            {
                // Worked example: orders 1, 2 and 3 hold 10, 6 and 4 prospects, so the total is
                // 20. Stage 1 gets 20 at 100%, stage 2 gets 10 (20 × 50%), and stage 3 gets 4 (40%
                // of 10).
                int actual = conteo
                    .Where(c => (c.Item1 ?? primerOrden) >= et.Orden)
                    .Sum(c => c.Item2);
                if (et.Orden <= primerOrden) actual = totalDos;

                // The rate is relative to the previous stage's count, rounded to two decimals and
                // capped at 100. A previous count of zero gives a rate of 0.
                decimal conv = anterior > 0 ? Math.Min(100m, Math.Round(100m * actual / anterior, 2)) : 0m;
                resFull.Add(new FunnelEtapaDto
                {
                    Etapa = et.Etapa,
                    Nombre = et.Nombre,
                    Cantidad = actual,
                    TasaConversion = conv
                });
                anterior = actual;
            }
            return resFull;
        }

        // This fallback runs only when no active stage exists. It counts prospects by their raw
        // stage text and maps them onto a fixed stage sequence.
        const string sqlFallback = @"
SELECT p.etapa AS Etapa, COUNT(*) AS Cantidad
FROM CrmProspecto p
WHERE (@Desde IS NULL OR p.fechaAlta >= CONVERT(DATETIME, @Desde, 120))
  AND (@Hasta IS NULL OR p.fechaAlta <= CONVERT(DATETIME, @Hasta, 120))
  AND (@SoloDe IS NULL OR p.creadoPor = @SoloDe)
  AND NOT (ISNULL(p.sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(p.sistemaOrigenId,0) = 0)
GROUP BY p.etapa;";
        var conteoFb = (await conn.QueryAsync<(string Etapa, int Cantidad)>(sqlFallback,
            new { desde, hasta, soloDe })).ToList();

        var ordenFb = new[]
        {
            "Oportunidad",
            "Negociacion",
            "Presupuesto",
            "PedidoEmitido",
            "PedidoEntregado",
            "Soporte"
        };
        var resFb = new List<FunnelEtapaDto>();
        // The first stage's base is every prospect not in 'Lost', compared without regard to case.
        int anteriorFb = conteoFb.Where(r => !string.Equals(r.Etapa, "Lost", StringComparison.OrdinalIgnoreCase)).Sum(r => r.Cantidad);
        foreach (var et in ordenFb)
        {
            // A stage absent from the results yields the default tuple, so its Cantidad is 0.
            int cantidad = conteoFb.FirstOrDefault(r => string.Equals(r.Etapa, et, StringComparison.OrdinalIgnoreCase)).Cantidad;
            decimal conv = anteriorFb > 0 ? Math.Min(100m, Math.Round(100m * cantidad / anteriorFb, 2)) : 0m;
            resFb.Add(new FunnelEtapaDto
            {
                Etapa = et,
                Cantidad = cantidad,
                TasaConversion = conv
            });
            // The base moves only on a non-zero count. Example: base 50, Oportunidad 20 gives 40%;
            // Negociacion 0 gives 0% and keeps the base at 20; Presupuesto 5 then gives 25%.
            if (cantidad > 0) anteriorFb = cantidad;
        }
        return resFb;
    }

    /// <summary>
    /// Averages and maximums the days from fechaAlta to fechaModificacion for each trimmed stage.
    /// It looks only at prospects created in the last six months that are neither won nor 'Lost'.
    /// The float average is truncated to an int, and the results are sorted slowest stage first.
    /// </summary>
    public async Task<IEnumerable<TiempoEnEtapaDto>> TiempoEnEtapaAsync(string? soloDe = null)
    {
        using var conn = _db.OpenConnection();
        const string sql = @"
SELECT ISNULL(LTRIM(RTRIM(p.etapa)), 'SIN ETAPA') AS Etapa,
       CONVERT(INT, AVG(CAST(DATEDIFF(DAY, p.fechaAlta, ISNULL(p.fechaModificacion, GETDATE())) AS FLOAT))) AS DiasPromedio,
       CONVERT(INT, MAX(CAST(DATEDIFF(DAY, p.fechaAlta, ISNULL(p.fechaModificacion, GETDATE())) AS FLOAT))) AS DiasMaximo,
       COUNT(*) AS Cantidad
FROM CrmProspecto p
WHERE p.fechaAlta >= DATEADD(MONTH, -6, GETDATE())
  AND NOT (ISNULL(p.sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(p.sistemaOrigenId,0) = 0)
  AND ISNULL(p.etapa, '') NOT LIKE '%_won'
  AND ISNULL(p.etapa, 'Lost') <> 'Lost'
  AND p.fechaModificacion IS NOT NULL
  AND (@SoloDe IS NULL OR p.creadoPor = @SoloDe)
GROUP BY ISNULL(LTRIM(RTRIM(p.etapa)), 'SIN ETAPA')
ORDER BY DiasPromedio DESC;";
        return await conn.QueryAsync<TiempoEnEtapaDto>(sql, new { soloDe });
    }

    /// <summary>
    /// Detecta valores que se desvían del promedio diario (z-score) en FechaAlta de prospectos.
    /// </summary>
    public async Task<IEnumerable<AnomaliaDto>> AnomaliasProspectosAsync(int dias = 60, decimal zUmbral = 2.0m)
    {
        // The same day-range construction as the trends, but each day counts distinct prospects
        // created that day, with 0 for empty days.
        using var conn = _db.OpenConnection();
        const string sql = @"
DROP TABLE IF EXISTS #rango;
CREATE TABLE #rango (Fecha DATE NOT NULL);
DECLARE @n INT = 0;
WHILE @n < @d
BEGIN
    INSERT INTO #rango VALUES (DATEADD(DAY, -@n, CAST(GETDATE() AS DATE)));
    SET @n = @n + 1;
END;

SELECT
    r.Fecha AS Fecha,
    ISNULL((
        SELECT COUNT(DISTINCT p.id)
        FROM CrmProspecto p
        WHERE CAST(p.fechaAlta AS DATE) = r.Fecha
          AND NOT (ISNULL(p.sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(p.sistemaOrigenId,0) = 0)
    ), 0) AS Valor
FROM #rango r
ORDER BY r.Fecha ASC;";

        var serie = (await conn.QueryAsync<(DateTime Fecha, int Valor)>(sql, new { d = dias })).ToList();
        // Fewer than five days is treated as too little data, and the method returns an empty
        // result.
        if (serie.Count < 5) return Enumerable.Empty<AnomaliaDto>();

        var valores = serie.Select(s => (decimal)s.Valor).ToList();
        var media = valores.Average();
        // This is the population standard deviation, since it divides by the count and not by
        // count − 1. When every day has the same value, sd is zero and nothing is reported, which
        // avoids dividing by zero.
        var sd = (decimal)Math.Sqrt((double)(valores.Sum(v => (v - media) * (v - media)) / valores.Count));
        if (sd == decimal.Zero) return Enumerable.Empty<AnomaliaDto>();

        var anomalias = new List<AnomaliaDto>();
        foreach (var fila in serie)
        {
            decimal z = (fila.Valor - media) / sd;
            // A day must pass the z threshold and also sit at least 3 prospects from the mean.
            // Worked example: with mean 4 and sd 2, a day of 10 has z = 3 and is rated Alta; a day
            // of 9 has z = 2.5 and is rated Media.
            if (Math.Abs(z) >= zUmbral && Math.Abs(fila.Valor - media) >= 3)
            {
                string sev = Math.Abs(z) >= 3 ? "Alta" : Math.Abs(z) >= 2.5m ? "Media" : "Baja";
                anomalias.Add(new AnomaliaDto
                {
                    Fecha = fila.Fecha,
                    Valor = fila.Valor,
                    Media = Math.Round(media, 2),
                    DesviacionEstandar = Math.Round(sd, 2),
                    ZScore = Math.Round(z, 2),
                    Severidad = sev
                });
            }
        }
        // Results are ordered by the size of the rounded z-score, largest first, so spikes and
        // dips are mixed together.
        return anomalias.OrderByDescending(a => Math.Abs(a.ZScore));
    }

    /// <summary>
    /// Calcula CSAT promedio de los últimos N días.
    /// </summary>
    public Task<decimal?> CsatPromedioAsync(int dias = 30, string? soloDe = null)
    {
        return _soporte.CsatPromedioAsync(dias, soloDe);
    }

    /// <summary>
    /// Writes one CrmReporteDia row for today's local date. Running it again on the same day
    /// overwrites that row through the MERGE, and the method always returns 1.
    /// </summary>
    public async Task<int> GenerarSnapshotHoyAsync()
    {
        using var conn = _db.OpenConnection();
        var hoy = DateTime.Now.Date;

        // SUM yields NULL when no rows match, which is why the pipeline and won-value figures are
        // coalesced to 0 below. The won and lost counts use fechaModificacion falling today
        // together with the current stage.
        var snap = await conn.QueryFirstOrDefaultAsync<dynamic>(@"
SELECT
    (SELECT COUNT(*) FROM CrmProspecto WHERE NOT (ISNULL(sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(sistemaOrigenId,0) = 0)) AS Prospectos,
    (SELECT SUM(ISNULL(montoPresupuestado,0)) FROM CrmProspecto WHERE NOT (ISNULL(sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(sistemaOrigenId,0) = 0) AND etapa NOT IN ('Lost') AND ISNULL(etapa,'') NOT LIKE '%_won') AS PipelineTotal,
    (SELECT SUM(ISNULL(montoPresupuestado,0)) FROM CrmProspecto WHERE NOT (ISNULL(sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(sistemaOrigenId,0) = 0) AND fechaModificacion >= @hoy AND fechaModificacion < DATEADD(DAY, 1, @hoy) AND etapa LIKE '%_won') AS ValorGanado,
    (SELECT COUNT(*) FROM CrmProspecto WHERE NOT (ISNULL(sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(sistemaOrigenId,0) = 0) AND fechaAlta >= @hoy AND fechaAlta < DATEADD(DAY, 1, @hoy)) AS Altas,
    (SELECT COUNT(*) FROM CrmProspecto WHERE NOT (ISNULL(sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(sistemaOrigenId,0) = 0) AND fechaModificacion >= @hoy AND fechaModificacion < DATEADD(DAY, 1, @hoy) AND etapa LIKE '%_won') AS Ganados,
    (SELECT COUNT(*) FROM CrmProspecto WHERE NOT (ISNULL(sistemaOrigen,'') = 'WatermakerCRM.v1' AND ISNULL(sistemaOrigenId,0) = 0) AND fechaModificacion >= @hoy AND fechaModificacion < DATEADD(DAY, 1, @hoy) AND etapa = 'Lost') AS Perdidos
;
", new { hoy });

        // Open tickets and today's ticket figure come from the support service for the same date.
        // CSAT is taken over the last 7 days, not the 30-day default.
        var (tk, th) = await _soporte.ConteoTicketsSnapshotAsync(hoy);
        decimal? csat = await CsatPromedioAsync(7);

        // The upsert is keyed on Fecha. The parameter names differ from the column names, for
        // example ProspectosNuevos feeds ProspectosAltas and TicketsCerradosHoy feeds TicketsHoy.
        await conn.ExecuteAsync(@"
MERGE CrmReporteDia AS x
USING (SELECT @Fecha AS Fecha) AS y
ON x.Fecha = y.Fecha
WHEN MATCHED THEN UPDATE SET
    Prospectos = @TotalProspectos,
    PipelineTotal = @ValorPipeline,
    ValorGanado = @ValorGanado,
    ProspectosAltas = @ProspectosNuevos,
    ContratosGanados = @ProspectosGanados,
    ContratosPerdidos = @ProspectosPerdidos,
    TicketsAbiertos = @TicketsAbiertos,
    TicketsHoy = @TicketsCerradosHoy,
    CsatPromedio = @CsatPromedio
WHEN NOT MATCHED THEN INSERT
    (Fecha, Prospectos, PipelineTotal, ValorGanado, ProspectosAltas, ContratosGanados, ContratosPerdidos, TicketsAbiertos, TicketsHoy, CsatPromedio)
VALUES
    (@Fecha, @TotalProspectos, @ValorPipeline, @ValorGanado, @ProspectosNuevos, @ProspectosGanados, @ProspectosPerdidos, @TicketsAbiertos, @TicketsCerradosHoy, @CsatPromedio);
", new
        {
            Fecha = hoy,
            TotalProspectos = (int)snap.Prospectos,
            ProspectosNuevos = (int)(snap.Altas ?? 0),
            ProspectosGanados = (int)(snap.Ganados ?? 0),
            ProspectosPerdidos = (int)(snap.Perdidos ?? 0),
            ValorPipeline = (decimal)(snap.PipelineTotal ?? 0m),
            ValorGanado = (decimal)(snap.ValorGanado ?? 0m),
            TicketsAbiertos = tk,
            TicketsCerradosHoy = th,
            CsatPromedio = csat
        });

        return 1;
    }
}
