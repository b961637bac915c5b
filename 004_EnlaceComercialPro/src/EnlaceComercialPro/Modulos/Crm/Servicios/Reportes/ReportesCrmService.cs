/*
 * Builds tenant-scoped CRM report rows. Most methods open a connection from the injected context,
 * run one aggregate SQL query through Dapper with the tenant key bound as @soloDe, and return the
 * dynamic rows unchanged. Ticket and licence reports are handed straight to the support query
 * service. The stage forecast is reshaped from totals computed by a forecast service built over
 * the same context. No state is kept between calls, and each query method opens and disposes its
 * own connection.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;
using EnlaceComercialPro.Services.Crm;
using System.Data;
using System.Dynamic;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Soporte.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;

public class ReportesCrmService : IReportesCrmService
{
    private readonly ICrmDbContext _db;
    private readonly IForecastService _forecast;
    private readonly ISoporteConsultasService _soporte;

    public ReportesCrmService(ICrmDbContext db, ISoporteConsultasService soporte)
    {
        _db = db;
        _soporte = soporte;
        // The forecast service is built here over the same _db rather than injected, so forecast
        // totals read through the same context as the SQL reports.
        _forecast = new ForecastService(db);
    }

    /// <summary>
    /// Rows are grouped by the linked user's full name, then the raw UsuarioAsignado text, then
    /// 'Sin asignar'. Two users sharing a name therefore merge into one row. The weighted amount
    /// sums MontoEstimado × ProbabilidadCierre / 100, so 10000 at 40 gives 4000. Date bounds are
    /// inclusive, and a null bound is skipped.
    /// </summary>
    public async Task<IEnumerable<object>> PipelinePorVendedorAsync(DateTime? desde, DateTime? hasta, string? soloDe = null)
    {
        // A null soloDe makes the tenant equality never true in SQL, so no rows come back.
        using var conn = _db.OpenConnection();
        return await conn.QueryAsync("""
            SELECT
                ISNULL(u.NombreCompleto, ISNULL(o.UsuarioAsignado, N'Sin asignar')) AS vendedor,
                COUNT(1) AS oportunidades,
                SUM(ISNULL(o.MontoEstimado, 0)) AS montoTotal,
                SUM(ISNULL(o.MontoEstimado, 0) * ISNULL(o.ProbabilidadCierre, 0) / 100.0) AS montoPonderado,
                SUM(CASE WHEN o.Estado = N'Ganada' THEN ISNULL(o.MontoEstimado, 0) ELSE 0 END) AS montoGanado,
                SUM(CASE WHEN o.Estado IN (N'Pendiente', N'Enviada') THEN 1 ELSE 0 END) AS abiertas,
                SUM(CASE WHEN o.Estado = N'Ganada' THEN 1 ELSE 0 END) AS ganadas,
                SUM(CASE WHEN o.Estado = N'Perdida' THEN 1 ELSE 0 END) AS perdidas
            FROM CrmOportunidad o
            LEFT JOIN CrmUsuarioComercial u ON u.IdUsuario = o.IdUsuarioComercial
            WHERE o.AdminTenantId = @soloDe          -- ⚠️ CRÍTICO: aislamiento multi-tenant
              AND (@desde IS NULL OR o.FechaCreacion >= @desde)
              AND (@hasta IS NULL OR o.FechaCreacion <= @hasta)
            GROUP BY ISNULL(u.NombreCompleto, ISNULL(o.UsuarioAsignado, N'Sin asignar'))
            ORDER BY montoPonderado DESC
            """, new { desde, hasta, soloDe });
    }

    /// <summary>
    /// Returns one row per origin, channel and campaign combination, with placeholders when no
    /// capture row exists. Through the LEFT JOIN, a lead with several CrmCaptacionLead rows is
    /// counted once per capture row. Rows are sorted by lead count, highest first.
    /// </summary>
    public async Task<IEnumerable<object>> LeadsPorCanalCampanaAsync(DateTime? desde, DateTime? hasta, string? soloDe = null)
    {
        using var conn = _db.OpenConnection();
        return await conn.QueryAsync("""
            SELECT
                ISNULL(l.Origen, N'Sin origen') AS origen,
                ISNULL(c.CanalKey, N'sin-canal') AS canal,
                ISNULL(c.Campana, N'Sin campaña') AS campana,
                COUNT(1) AS leads,
                SUM(CASE WHEN l.Estado = N'Convertido' THEN 1 ELSE 0 END) AS convertidos
            FROM CrmLead l
            LEFT JOIN CrmCaptacionLead c ON c.IdLead = l.IdLead
            WHERE l.AdminTenantId = @soloDe          -- ⚠️ CRÍTICO: aislamiento multi-tenant
              AND (@desde IS NULL OR l.FechaCreacion >= @desde)
              AND (@hasta IS NULL OR l.FechaCreacion <= @hasta)
            GROUP BY ISNULL(l.Origen, N'Sin origen'), ISNULL(c.CanalKey, N'sin-canal'), ISNULL(c.Campana, N'Sin campaña')
            ORDER BY leads DESC
            """, new { desde, hasta, soloDe });
    }

    /// <summary>
    /// The window starts meses months before the current UTC time, so the oldest month is usually
    /// partial. The 'yyyy-MM' keys sort chronologically as text. Months with no opportunities
    /// produce no row.
    /// </summary>
    public async Task<IEnumerable<object>> GanadosPerdidosPorMesAsync(int meses = 12, string? soloDe = null)
    {
        using var conn = _db.OpenConnection();
        return await conn.QueryAsync($"""
            SELECT
                FORMAT(FechaCreacion, 'yyyy-MM') AS periodo,
                SUM(CASE WHEN Estado = N'Ganada' THEN 1 ELSE 0 END) AS ganadas,
                SUM(CASE WHEN Estado = N'Perdida' THEN 1 ELSE 0 END) AS perdidas,
                SUM(CASE WHEN Estado = N'Ganada' THEN ISNULL(MontoEstimado, 0) ELSE 0 END) AS montoGanado,
                SUM(CASE WHEN Estado = N'Perdida' THEN ISNULL(MontoEstimado, 0) ELSE 0 END) AS montoPerdido
            FROM CrmOportunidad
            WHERE AdminTenantId = @soloDe              -- ⚠️ CRÍTICO: aislamiento multi-tenant
              AND FechaCreacion >= DATEADD(month, -{meses}, GETUTCDATE())
            GROUP BY FORMAT(FechaCreacion, 'yyyy-MM')
            ORDER BY periodo
            """, new { soloDe });
    }

    /// <summary>
    /// Arguments pass through unchanged, so filtering and row shape come from the support service.
    /// </summary>
    public Task<IEnumerable<object>> TicketsPorAgenteAsync(DateTime? desde, DateTime? hasta, string? soloDe = null)
        => _soporte.ReporteTicketsPorAgenteAsync(desde, hasta, soloDe);

    public Task<IEnumerable<object>> TicketsPorNivelEstadoAsync(string? soloDe = null)
        => _soporte.ReporteTicketsPorNivelEstadoAsync(soloDe);

    /// <summary>
    /// Activities are tied to a tenant through EntidadId, matched against both leads and
    /// opportunities. An activity counts when either linked entity belongs to the tenant and is
    /// dropped when neither does. A null Completada falls into 'Pendiente'.
    /// </summary>
    public async Task<IEnumerable<object>> ActividadesPorTipoAsync(DateTime? desde, DateTime? hasta, string? soloDe = null)
    {
        using var conn = _db.OpenConnection();
        return await conn.QueryAsync("""
            SELECT a.TipoActividad AS tipo,
                   CASE WHEN a.Completada = 1 THEN N'Completada' ELSE N'Pendiente' END AS estado,
                   COUNT(1) AS total
            FROM CrmActividad a
            LEFT JOIN CrmLead l ON l.IdLead = a.EntidadId
            LEFT JOIN CrmOportunidad op ON op.IdOportunidad = a.EntidadId
            WHERE (l.AdminTenantId = @soloDe OR op.AdminTenantId = @soloDe)  -- ⚠️ interseccionar con la entidad ligada
              AND (@desde IS NULL OR a.FechaCreacion >= @desde)
              AND (@hasta IS NULL OR a.FechaCreacion <= @hasta)
            GROUP BY a.TipoActividad, CASE WHEN a.Completada = 1 THEN N'Completada' ELSE N'Pendiente' END
            ORDER BY tipo, estado
            """, new { desde, hasta, soloDe });
    }

    /// <summary>
    /// Each per-stage total becomes a string-keyed ExpandoObject, so rows have the same
    /// dictionary-like form as the Dapper rows from the other reports. ToList runs the projection
    /// once before returning.
    /// </summary>
    public async Task<IEnumerable<object>> ForecastPorEtapaAsync(string? soloDe = null)
    {
        var totales = await _forecast.TotalesAsync(soloDe);
        return totales.PorEtapa.Select(e =>
        {
            IDictionary<string, object?> fila = new ExpandoObject();
            fila["etapa"] = e.Etapa;
            fila["cantidad"] = e.Cantidad;
            fila["monto"] = e.Monto;
            fila["probabilidad"] = e.Probabilidad;
            fila["ponderado"] = e.Ponderado;
            return (object)fila;
        }).ToList();
    }

    /// <summary>
    /// The 60-day default threshold is passed to the support service along with the tenant key.
    /// </summary>
    public Task<IEnumerable<object>> LicenciasPorVencerAsync(int diasUmbral = 60, string? soloDe = null)
        => _soporte.ReporteLicenciasPorVencerAsync(diasUmbral, soloDe);
}
