/*
 * Builds CRM reports from SQL Server tables: trend series, a stage funnel, time spent in each
 * stage, z-score anomalies in new prospects and an average CSAT, and also writes today's KPI
 * snapshot. Each method opens its own connection from the injected context and disposes it when it
 * returns. The trend and anomaly methods read the snapshot table that GenerarSnapshotHoyAsync
 * upserts, so their series only hold days for which a snapshot was written.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Data;

namespace EnlaceComercialPro.Services.Crm.Reportes;

public class ReportesAvanzadosService : IReportesAvanzadosService
{
    private readonly ICrmDbContext _db;
    public ReportesAvanzadosService(ICrmDbContext db) { _db = db; }

    /// <summary>
    /// The window starts at today's date at midnight minus dias, so dias = 30 covers the day thirty
    /// days ago through today, at most 31 rows.
    /// </summary>
    public async Task<IEnumerable<TendenciaPuntoDto>> TendenciaPipelineAsync(int dias = 30)
    {
        using var c = _db.OpenConnection();
        return await c.QueryAsync<TendenciaPuntoDto>(@"
                SELECT Fecha, ValorPipeline AS Valor
                FROM ECRMP_KpiSnapshotsDiarios
                WHERE Fecha >= DATEADD(DAY, -@d, CAST(GETDATE() AS DATE))
                ORDER BY Fecha", new { d = dias });
    }

    /// <summary>
    /// TicketsAbiertos is cast to decimal so that both trend series fit the same DTO.
    /// </summary>
    public async Task<IEnumerable<TendenciaPuntoDto>> TendenciaTicketsAsync(int dias = 30)
    {
        using var c = _db.OpenConnection();
        return await c.QueryAsync<TendenciaPuntoDto>(@"
                SELECT Fecha, CAST(TicketsAbiertos AS DECIMAL(18,2)) AS Valor
                FROM ECRMP_KpiSnapshotsDiarios
                WHERE Fecha >= DATEADD(DAY, -@d, CAST(GETDATE() AS DATE))
                ORDER BY Fecha", new { d = dias });
    }

    public async Task<IEnumerable<FunnelEtapaDto>> FunnelConversionAsync(DateTime? desde, DateTime? hasta)
    {
        using var c = _db.OpenConnection();
        var rows = (await c.QueryAsync<(string Etapa, int Cantidad)>(@"
                SELECT Estatus AS Etapa, COUNT(*) AS Cantidad
                FROM ECRMP_Prospectos
                WHERE (@desde IS NULL OR FechaRegistro >= @desde)
                  AND (@hasta IS NULL OR FechaRegistro < @hasta)
                GROUP BY Estatus", new { desde, hasta })).ToList();
        // Statuses outside this list, such as PERDIDO, still count toward the initial total but
        // get no funnel row.
        string[] ordenEt = { "NUEVO", "EN_CONTACTO", "CALIFICADO", "EN_NEGOCIACION", "PROPUESTA", "GANADO" };
        var total = rows.Sum(r => r.Cantidad);
        var resultado = new List<FunnelEtapaDto>();
        foreach (var et in ordenEt)
        {
            // On a value tuple, FirstOrDefault returns (null, 0) when no group matches, so a
            // missing stage reports 0 instead of throwing.
            var cant = rows.FirstOrDefault(r => string.Equals(r.Etapa, et, StringComparison.OrdinalIgnoreCase)).Cantidad;
            // The rate is measured against the running denominator. For example, with 100
            // prospects, NUEVO 50 gives 50%, and then EN_CONTACTO 20 gives 20*100/50 = 40%.
            var tasa = total > 0 ? Math.Round((decimal)cant * 100 / total, 2) : 0m;
            resultado.Add(new FunnelEtapaDto { Etapa = et, Cantidad = cant, TasaConversion = tasa });
            // Stages with zero count leave the denominator alone, so the next stage is measured
            // against the last non-empty one and the divisor never drops to zero.
            if (cant > 0) total = cant; // tasa acumulativa en cadena
        }
        return resultado;
    }

    public async Task<IEnumerable<TiempoEnEtapaDto>> TiempoEnEtapaAsync()
    {
        using var c = _db.OpenConnection();
        // Only transitions that record both a previous stage and its days are counted, and the
        // average is taken in decimal so it is not truncated to whole days.
        return await c.QueryAsync<TiempoEnEtapaDto>(@"
                SELECT EtapaAnterior AS Etapa,
                       COUNT(DISTINCT IdProspecto) AS Prospectos,
                       CAST(AVG(CAST(DiasEnEtapaAnterior AS DECIMAL(10,2))) AS DECIMAL(10,2)) AS PromedioDias,
                       MAX(DiasEnEtapaAnterior) AS MaxDias
                FROM ECRMP_EtapaHistorial
                WHERE EtapaAnterior IS NOT NULL AND DiasEnEtapaAnterior IS NOT NULL
                GROUP BY EtapaAnterior
                ORDER BY PromedioDias DESC");
    }

    public async Task<IEnumerable<AnomaliaDto>> AnomaliasProspectosAsync(int dias = 60, decimal zUmbral = 2.0m)
    {
        using var c = _db.OpenConnection();
        var serie = (await c.QueryAsync<(DateTime Fecha, int ProspectosNuevos)>(@"
                SELECT Fecha, ProspectosNuevos
                FROM ECRMP_KpiSnapshotsDiarios
                WHERE Fecha >= DATEADD(DAY, -@d, CAST(GETDATE() AS DATE))
                ORDER BY Fecha", new { d = dias })).ToList();

        // Fewer than five days of data is treated as too little to judge, and no anomalies are
        // reported.
        if (serie.Count < 5) return Enumerable.Empty<AnomaliaDto>();

        var valores = serie.Select(s => (decimal)s.ProspectosNuevos).ToList();
        var media = valores.Average();
        // This is population variance, dividing by n rather than n-1. For example, values
        // 2,4,4,4,5,5,7,9 give mean 5, variance 4 and deviation 2, so the day with 9 gets z = 2
        // and meets the default threshold.
        var varianza = valores.Sum(v => (v - media) * (v - media)) / valores.Count;
        var desv = (decimal)Math.Sqrt((double)varianza);
        // If every day has the same value the deviation is zero, and returning here avoids
        // dividing by it.
        if (desv == 0m) return Enumerable.Empty<AnomaliaDto>();

        var anomalias = new List<AnomaliaDto>();
        foreach (var s in serie)
        {
            var z = ((decimal)s.ProspectosNuevos - media) / desv;
            if (Math.Abs(z) >= zUmbral)
            {
                // Severity comes from |z|: 3 or more is ALTA, 2.5 or more is MEDIA, anything else
                // that passed zUmbral is BAJA, so a zUmbral above 3 yields only ALTA.
                var sev = Math.Abs(z) >= 3m ? "ALTA" : (Math.Abs(z) >= 2.5m ? "MEDIA" : "BAJA");
                anomalias.Add(new AnomaliaDto
                {
                    Fecha = s.Fecha,
                    Valor = s.ProspectosNuevos,
                    Media = Math.Round(media, 2),
                    DesviacionEstandar = Math.Round(desv, 2),
                    ZScore = Math.Round(z, 2),
                    Severidad = sev
                });
            }
        }
        // Sorting uses the rounded absolute z, so the largest spikes and drops both come first.
        return anomalias.OrderByDescending(a => Math.Abs(a.ZScore));
    }

    /// <summary>
    /// The result is null when no rated response falls in the window. The cutoff uses GETDATE()
    /// with its time part, so the window rolls from the current moment instead of from midnight.
    /// </summary>
    public async Task<decimal?> CsatPromedioAsync(int dias = 30)
    {
        using var c = _db.OpenConnection();
        return await c.ExecuteScalarAsync<decimal?>(@"
                SELECT AVG(CAST(Calificacion AS DECIMAL(3,2)))
                FROM ECRMP_HelpDesk_CSATInvitaciones
                WHERE Calificacion IS NOT NULL
                  AND FechaRespuesta >= DATEADD(DAY, -@d, GETDATE())", new { d = dias });
    }

    public async Task<int> GenerarSnapshotHoyAsync()
    {
        using var c = _db.OpenConnection();
        // Today's date comes from the application server's clock, while the read queries above
        // compare against the database's GETDATE().
        var hoy = DateTime.Today;

        // Prospectos
        var pros = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT
                    COUNT(*) AS TotalProspectos,
                    SUM(CASE WHEN CAST(FechaRegistro AS DATE) = @hoy THEN 1 ELSE 0 END) AS ProspectosNuevos,
                    SUM(CASE WHEN Estatus = 'GANADO' THEN 1 ELSE 0 END) AS ProspectosGanados,
                    SUM(CASE WHEN Estatus = 'PERDIDO' THEN 1 ELSE 0 END) AS ProspectosPerdidos,
                    ISNULL(SUM(CASE WHEN Estatus NOT IN ('GANADO','PERDIDO') THEN ValorEstimado ELSE 0 END), 0) AS ValorPipeline,
                    ISNULL(SUM(CASE WHEN Estatus = 'GANADO' THEN ValorEstimado ELSE 0 END), 0) AS ValorGanado
                FROM ECRMP_Prospectos", new { hoy });

        // A ticket counts as open when its state is none of the three terminal states used for
        // closed tickets below.
        var ticketsAb = await c.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM ECRMP_HelpDesk_Tickets WHERE Estado NOT IN ('CERRADO','CANCELADO','RESUELTO')");
        var ticketsCerrHoy = await c.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM ECRMP_HelpDesk_Tickets WHERE Estado IN ('CERRADO','CANCELADO','RESUELTO') AND CAST(FechaCierre AS DATE) = @h", new { h = hoy });

        // CSAT here covers the last 7 days and is fetched over a second connection while this one
        // stays open.
        var csat = await CsatPromedioAsync(7);

        // The MERGE is keyed on Fecha, so running this again on the same day overwrites that day's
        // row instead of adding a second one. The SUM columns are NULL on an empty table, hence
        // the ?? 0 fallbacks, while COUNT(*) always returns a number and is cast directly.
        await c.ExecuteAsync(@"
                MERGE ECRMP_KpiSnapshotsDiarios AS tgt
                USING (SELECT @Fecha AS Fecha) AS src ON tgt.Fecha = src.Fecha
                WHEN MATCHED THEN UPDATE SET
                    TotalProspectos = @TotalProspectos, ProspectosNuevos = @ProspectosNuevos,
                    ProspectosGanados = @ProspectosGanados, ProspectosPerdidos = @ProspectosPerdidos,
                    ValorPipeline = @ValorPipeline, ValorGanado = @ValorGanado,
                    TicketsAbiertos = @TicketsAbiertos, TicketsCerradosHoy = @TicketsCerradosHoy,
                    CsatPromedio = @CsatPromedio
                WHEN NOT MATCHED THEN INSERT
                    (Fecha, TotalProspectos, ProspectosNuevos, ProspectosGanados, ProspectosPerdidos,
                     ValorPipeline, ValorGanado, TicketsAbiertos, TicketsCerradosHoy, CsatPromedio)
                    VALUES
                    (@Fecha, @TotalProspectos, @ProspectosNuevos, @ProspectosGanados, @ProspectosPerdidos,
                     @ValorPipeline, @ValorGanado, @TicketsAbiertos, @TicketsCerradosHoy, @CsatPromedio);",
            new
            {
                Fecha = hoy, TotalProspectos = (int)pros.TotalProspectos,
                ProspectosNuevos = (int)(pros.ProspectosNuevos ?? 0),
                ProspectosGanados = (int)(pros.ProspectosGanados ?? 0),
                ProspectosPerdidos = (int)(pros.ProspectosPerdidos ?? 0),
                ValorPipeline = (decimal)(pros.ValorPipeline ?? 0m),
                ValorGanado = (decimal)(pros.ValorGanado ?? 0m),
                TicketsAbiertos = ticketsAb, TicketsCerradosHoy = ticketsCerrHoy, CsatPromedio = csat
            });
        // The method returns 1 once the upsert completes, not the number of rows the MERGE
        // affected.
        return 1;
    }
}
