/*
 * Runs read-only reporting queries against the active tenant's database through Dapper and maps
 * each result onto a DTO list or a single DTO. Each public method gets its own connection from
 * Open, which reads the tenant connection string on every call, so no connection or query state is
 * shared between calls. Most methods are a single SQL statement over a view, with parameters for
 * the period and the row limit. The two kardex methods also work in memory: one adds a running
 * balance to movements, the other derives stock metrics and a per-day heatmap.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Consultas de reportes de Ventas (Facturado, Top Clientes/Productos, Aging CxC, CFDIs en limbo,
/// Kardex, KPIs) — contra la BD de BriteVex del tenant activo.
/// </summary>
public class ReportesBritevexService
{
    /// <summary>
    /// Source of the tenant connection string, read on every Open call, so a tenant switch takes
    /// effect on the next query.
    /// </summary>
    private readonly IConnectionStringAccessor _conn;
    private readonly ILogger<ReportesBritevexService> _log;

    /// <summary>
    /// Both dependencies are injected and no other state is kept between calls.
    /// </summary>
    public ReportesBritevexService(IConnectionStringAccessor conn, ILogger<ReportesBritevexService> log)
    {
        _conn = conn;
        _log = log;
    }

    /// <summary>
    /// Returns an unopened connection. Dapper opens and closes a closed connection around each
    /// query, and the caller's using disposes it.
    /// </summary>
    private SqlConnection Open()
    {
        var cs = _conn.GetConexionIBC();
        // A blank or missing string means no company is selected, and failing here stops the
        // method before any SQL runs.
        if (string.IsNullOrWhiteSpace(cs))
            throw new InvalidOperationException("ConexionIBC no configurada — sin empresa activa.");
        return new SqlConnection(cs);
    }

    // -------------------------------------------------------------------------
    // Facturado por mes (últimos N años)
    // -------------------------------------------------------------------------
    public async Task<List<FacturadoMesDto>> FacturadoPorMesAsync(int? aniosAtras = 1)
    {
        using var db = Open();
        const string sql = @"
                SELECT PeriodYear, PeriodMonth,
                       SUM(SubTotal)  AS SubTotal,
                       SUM(TotalTax)  AS Iva,
                       SUM(Total)     AS Total
                FROM dbo.vwLBSDocCustomerInvoicedPerMonthList
                WHERE PeriodYear >= YEAR(GETDATE()) - @AniosAtras
                GROUP BY PeriodYear, PeriodMonth
                ORDER BY PeriodYear, PeriodMonth";
        // Null falls back to 1. The filter uses calendar years, not a rolling window: with 1 it
        // returns every month of the current year and of the whole previous year, oldest first.
        return (await db.QueryAsync<FacturadoMesDto>(sql, new { AniosAtras = aniosAtras ?? 1 })).ToList();
    }

    // -------------------------------------------------------------------------
    // Top clientes
    // -------------------------------------------------------------------------
    public async Task<List<TopClienteDto>> TopClientesAsync(int top = 20, int diasAtras = 365)
    {
        using var db = Open();
        const string sql = @"
                SELECT TOP (@Top)
                       BusinessEntityName AS Cliente,
                       SUM(Total)              AS Facturado,
                       SUM(TotalTax)           AS Iva,
                       COUNT(DISTINCT DocumentID) AS NumFacturas,
                       AVG(Total)              AS TicketPromedio
                FROM dbo.vwLBSDocCustomerInvoiceList
                WHERE Cancelled = 0 AND Deleted = 0
                  AND CAST(DateDocument AS date) >= DATEADD(DAY, -@Dias, CAST(GETDATE() AS date))
                  AND BusinessEntityName IS NOT NULL
                GROUP BY BusinessEntityName
                ORDER BY SUM(Total) DESC";
        // Dates are compared without their time, so with 365 the window starts 365 days before
        // today and includes today. Cancelled, deleted and unnamed-customer rows are dropped
        // before grouping, and TOP keeps the highest totals.
        return (await db.QueryAsync<TopClienteDto>(sql, new { Top = top, Dias = diasAtras })).ToList();
    }

    // -------------------------------------------------------------------------
    // Top productos vendidos
    // -------------------------------------------------------------------------
    public async Task<List<TopProductoDto>> TopProductosAsync(int top = 20, int? anio = null)
    {
        using var db = Open();
        const string sql = @"
                SELECT TOP (@Top)
                       ProductKey,
                       Description,
                       SUM(TotalQuantity) AS Cantidad,
                       SUM(TotalItem)     AS Importe
                FROM dbo.vwLBSDocCustomerInvoicedBestProductsList
                WHERE (@Anio IS NULL OR PeriodYear = @Anio)
                GROUP BY ProductKey, Description
                ORDER BY SUM(TotalItem) DESC";
        // A null year makes the IS NULL test true, so quantities and amounts are summed across all
        // years for each product.
        return (await db.QueryAsync<TopProductoDto>(sql, new { Top = top, Anio = anio })).ToList();
    }

    // -------------------------------------------------------------------------
    // CFDIs en limbo (no timbrados)
    // -------------------------------------------------------------------------
    public async Task<List<CfdiLimboDto>> CfdisEnLimboAsync(int diasMinimos = 1, int diasMaximos = 30)
    {
        using var db = Open();
        const string sql = @"
                SELECT DocumentID,
                       OfficialName,
                       DateDocument,
                       Title,
                       CFDStatus,
                       CFDStatusID,
                       CFDIFolioFiscal,
                       Total,
                       ModuleName,
                       DATEDIFF(DAY, DateDocument, GETDATE()) AS DiasAntiguedad
                FROM dbo.vwLBSDocCustomerCFDList
                WHERE Cancelled = 0
                  AND Deleted   = 0
                  AND ISNULL(CFDIFolioFiscal, '') = ''   -- sin UUID = no timbrada
                  AND CFDStatusID <> 3                    -- 3 = timbrado OK
                  AND DATEDIFF(DAY, DateDocument, GETDATE()) BETWEEN @Min AND @Max
                ORDER BY DateDocument ASC";
        // BETWEEN is inclusive and DATEDIFF counts day boundaries. With 1 and 30, a document dated
        // yesterday is included and one dated today is not; results are listed oldest first.
        return (await db.QueryAsync<CfdiLimboDto>(sql, new { Min = diasMinimos, Max = diasMaximos })).ToList();
    }

    // -------------------------------------------------------------------------
    // Aging de CxC
    // -------------------------------------------------------------------------
    public async Task<List<AgingDto>> AgingCxcAsync(int top = 50)
    {
        using var db = Open();
        const string sql = @"
                ;WITH facturas AS (
                    SELECT BusinessEntityName,
                           DocFolio,
                           CAST(DateDocument AS date) AS Fecha,
                           Balance,
                           DATEDIFF(DAY, CAST(DateDocument AS date), CAST(GETDATE() AS date)) AS Dias
                    FROM dbo.vwLBSDocCustomerInvoiceList
                    WHERE Cancelled = 0 AND Deleted = 0
                      AND Balance > 0
                      AND BusinessEntityName IS NOT NULL
                )
                SELECT TOP (@Top)
                       BusinessEntityName AS Cliente,
                       SUM(Balance) AS Total,
                       SUM(CASE WHEN Dias <= 30 THEN Balance ELSE 0 END)               AS Dias_0_30,
                       SUM(CASE WHEN Dias BETWEEN 31 AND 60 THEN Balance ELSE 0 END)   AS Dias_31_60,
                       SUM(CASE WHEN Dias BETWEEN 61 AND 90 THEN Balance ELSE 0 END)   AS Dias_61_90,
                       SUM(CASE WHEN Dias > 90 THEN Balance ELSE 0 END)                AS Dias_Mas_90,
                       COUNT(*) AS NumFacturas,
                       MAX(Dias) AS MaxDias
                FROM facturas
                GROUP BY BusinessEntityName
                ORDER BY SUM(Balance) DESC";
        // Only open balances reach the buckets. Dias <= 30 also takes documents dated after today
        // (negative Dias), so the four buckets add up to Total. Example: a 45-day-old invoice with
        // balance 100 adds 100 to Dias_31_60, and that customer's MaxDias is at least 45.
        return (await db.QueryAsync<AgingDto>(sql, new { Top = top })).ToList();
    }

    // -------------------------------------------------------------------------
    // Productos (search para picker del kardex)
    // -------------------------------------------------------------------------
    public async Task<List<ProductoLookupDto>> BuscarProductosAsync(string q, int max = 20)
    {
        using var db = Open();
        const string sql = @"
                SELECT TOP (@max) ProductID, ProductKey, ProductName
                FROM dbo.vwLBSProductList
                WHERE (@q = '' OR ProductKey LIKE @qp OR ProductName LIKE @qp)
                ORDER BY ProductName";
        // A null q becomes an empty @q, which turns the filter off and returns the first max
        // products by name. Otherwise q is wrapped in % so it can match anywhere in the key or the
        // name.
        return (await db.QueryAsync<ProductoLookupDto>(sql, new { max, q = q ?? "", qp = "%" + q + "%" })).ToList();
    }

    public async Task<List<AlmacenLookupDto>> AlmacenesAsync()
    {
        using var db = Open();
        const string sql = @"
                SELECT DepotID, DepotName
                FROM dbo.vwLBSDepotList
                ORDER BY DepotName";
        // Lists every depot ordered by name, with no filter or limit.
        return (await db.QueryAsync<AlmacenLookupDto>(sql)).ToList();
    }

    // -------------------------------------------------------------------------
    // Kardex de un producto
    // -------------------------------------------------------------------------
    public async Task<List<KardexMovimientoDto>> KardexMovimientosAsync(long productoId, DateTime? from, DateTime? to, long? depotId)
    {
        using var db = Open();
        const string sql = @"
                SELECT DateTransaction, ModuleName, Folio, DepotName, DocumentID,
                       Quantity, Unit, BaseUnit, QuantityDoc
                FROM dbo.vwLBSProductKardex
                WHERE ProductID = @productoId
                  AND (@from IS NULL OR DateTransaction >= @from)
                  AND (@to   IS NULL OR DateTransaction <= @to)
                  AND (@depotId IS NULL OR DepotID = @depotId)
                ORDER BY DateTransaction ASC, DocumentID ASC";
        // Each date filter and the depot filter is skipped when its argument is null. Ordering by
        // DocumentID after the date keeps tied movements in a fixed order, and the running balance
        // below depends on that order.
        var movs = (await db.QueryAsync<KardexMovimientoDto>(sql,
            new { productoId, from, to, depotId })).ToList();

        // Calcular saldo acumulado.
        decimal saldo = 0;
        // The balance starts at zero, so when from is set it is the net of movements inside the
        // range, not the stock on hand. Example: quantities 10, -3, 5 give Saldo 10, 7, 12.
        foreach (var m in movs)
        {
            saldo += (decimal)m.Quantity;
            m.Saldo = saldo;
            // A zero quantity is labelled Entrada.
            m.TipoMovimiento = m.Quantity >= 0 ? "Entrada" : "Salida";
        }

        return movs;
    }

    public async Task<KardexAnalisisDto> KardexAnalisisAsync(long productoId, int diasHistorial = 90)
    {
        // All the queries below, including both PeriodoSumaAsync calls, run one after another on
        // this single connection.
        using var db = Open();

        // 1) Movimientos del periodo (para heatmap)
        var rows = (await db.QueryAsync<dynamic>(@"
                SELECT DateTransaction, Quantity, ModuleName, DepotName
                FROM dbo.vwLBSProductKardex
                WHERE ProductID = @productoId
                  AND DateTransaction >= DATEADD(DAY, -@dias, GETDATE())
                ORDER BY DateTransaction ASC",
            new { productoId, dias = diasHistorial })).ToList();

        // 2) Saldo actual
        decimal saldoActual = (await db.ExecuteScalarAsync<decimal?>(
            @"SELECT ISNULL(SUM(CAST(Quantity AS DECIMAL(18,3))),0) FROM dbo.vwLBSProductKardex WHERE ProductID = @productoId",
            new { productoId })) ?? 0;

        // 3) Entradas/Salidas del periodo
        decimal entradas = 0, salidas = 0;
        // Collects each calendar day that had a non-positive movement; promedioSalidasDia stays 0
        // while this set is empty.
        var diasConSalida = new HashSet<DateTime>();
        foreach (var r in rows)
        {
            // A zero quantity goes to the else branch: it adds nothing to salidas but still marks
            // its day.
            decimal q = Convert.ToDecimal(r.Quantity);
            if (q > 0) entradas += q;
            else { salidas += Math.Abs(q); diasConSalida.Add(((DateTime)r.DateTransaction).Date); }
        }

        // The total is divided by the full diasHistorial, not by the number of days with outflows.
        // Example: 45 units out over 90 days gives 0.5 per day.
        decimal promedioSalidasDia = diasConSalida.Count > 0
            ? Math.Round(salidas / diasHistorial, 2)
            : 0;
        // Continuing the example, a current balance of 20 gives Math.Floor(20 / 0.5) = 40 days of
        // coverage, so the stock-out date is now plus 40 days. With no outflow or no positive
        // stock, both values stay null.
        int? coberturaDias = promedioSalidasDia > 0 && saldoActual > 0
            ? (int)Math.Floor(saldoActual / promedioSalidasDia)
            : null;
        DateTime? fechaStockOut = coberturaDias.HasValue
            ? DateTime.Now.AddDays(coberturaDias.Value)
            : null;

        // 4) Rotación mensual simple = salidas totales / promedio de inventario (asumimos inv promedio = saldoActual)
        decimal inventarioPromedio = saldoActual;
        // Math.Max keeps the divisor at 1 or more when the balance is between 0 and 1. Example: 45
        // out, a balance of 20 and 90 days give 45 / 20 * 30 / 90 = 0.75.
        decimal rotacionMensual = inventarioPromedio > 0
            ? Math.Round((salidas / Math.Max(inventarioPromedio, 1)) * 30m / diasHistorial, 2)
            : 0;

        // 5) Heatmap diario
        var heatmap = rows
            .GroupBy(r => ((DateTime)r.DateTransaction).Date)
            .Select(g => new HeatmapDayDto
            {
                Fecha = g.Key,
                Movimientos = g.Count(),
                Entradas = (decimal)g.Where(x => Convert.ToDecimal(x.Quantity) > 0).Sum(x => (double)Convert.ToDecimal(x.Quantity)),
                Salidas = (decimal)g.Where(x => Convert.ToDecimal(x.Quantity) < 0).Sum(x => Math.Abs((double)Convert.ToDecimal(x.Quantity)))
            })
            .OrderBy(x => x.Fecha)
            .ToList();

        // The heatmap built above has one entry per calendar day with movements, and its
        // Movimientos also counts zero-quantity rows. Entradas30d and Salidas30d use a fixed
        // 30-day window whatever diasHistorial is, while SaldoActual covers the whole history.
        return new KardexAnalisisDto
        {
            ProductoId = productoId,
            SaldoActual = saldoActual,
            Entradas30d = await PeriodoSumaAsync(db, productoId, 30, soloEntradas: true),
            Salidas30d = await PeriodoSumaAsync(db, productoId, 30, soloEntradas: false),
            PromedioSalidasDia = promedioSalidasDia,
            CoberturaDias = coberturaDias,
            RotacionMensual = rotacionMensual,
            FechaStockOut = fechaStockOut,
            Heatmap = heatmap
        };
    }

    /// <summary>
    /// Returns the absolute sum of the positive (soloEntradas) or negative quantities over the last
    /// dias days. The window starts at the current time minus dias, time of day included, and the
    /// result is 0 when nothing matches.
    /// </summary>
    private async Task<decimal> PeriodoSumaAsync(SqlConnection db, long productoId, int dias, bool soloEntradas)
    {
        // cond is one of two fixed literals, so the interpolated SQL only ever takes these two
        // shapes, and the values travel as parameters.
        var cond = soloEntradas ? "> 0" : "< 0";
        var sql = $@"
                SELECT ISNULL(SUM(CAST(ABS(Quantity) AS DECIMAL(18,3))),0)
                FROM dbo.vwLBSProductKardex
                WHERE ProductID = @productoId
                  AND DateTransaction >= DATEADD(DAY, -@dias, GETDATE())
                  AND Quantity {cond}";
        var v = await db.ExecuteScalarAsync<decimal?>(sql, new { productoId, dias });
        return v ?? 0;
    }

    // -------------------------------------------------------------------------
    // Top clientes de un producto
    // -------------------------------------------------------------------------
    public async Task<List<TopClienteProductoDto>> TopClientesProductoAsync(long productoId, int diasAtras = 365, int top = 20)
    {
        using var db = Open();
        const string sql = @"
                SELECT TOP (@top)
                       BusinessEntityName AS Cliente,
                       SUM(Quantity)      AS Cantidad,
                       SUM(TotalItem)     AS Importe,
                       COUNT(DISTINCT DocumentID) AS NumFacturas,
                       AVG(UnitPrice)     AS PrecioPromedio,
                       MAX(DateDocument)  AS UltimaCompra
                FROM dbo.vwLBSDocCustomerInvoicesItemList
                WHERE ProductID = @productoId
                  AND Cancelled = 0 AND Deleted = 0
                  AND CAST(DateDocument AS date) >= DATEADD(DAY, -@dias, CAST(GETDATE() AS date))
                  AND BusinessEntityName IS NOT NULL
                GROUP BY BusinessEntityName
                ORDER BY SUM(TotalItem) DESC";
        // Uses the same window rules as TopClientesAsync, limited to one product. PrecioPromedio
        // is the plain average of line unit prices, not weighted by quantity, and UltimaCompra is
        // the latest document date in the window.
        var rows = await db.QueryAsync<TopClienteProductoDto>(sql,
                    new { productoId, dias = diasAtras, top });
        return rows.ToList();
    }

    // -------------------------------------------------------------------------
    // KPIs ejecutivos
    // -------------------------------------------------------------------------
    public async Task<KpisDto> KpisAsync(int diasAtras = 30)
    {
        using var db = Open();
        // Only deleted rows are filtered out; cancelled invoices are left out of the totals, the
        // average and the balance, and are counted separately.
        const string sql = @"
                SELECT
                  SUM(CASE WHEN Cancelled=0 THEN Total ELSE 0 END)    AS TotalFacturado,
                  SUM(CASE WHEN Cancelled=0 THEN TotalTax ELSE 0 END) AS IvaTotal,
                  COUNT(DISTINCT CASE WHEN Cancelled=0 THEN DocumentID END) AS NumFacturas,
                  COUNT(DISTINCT BusinessEntityName)  AS NumClientes,
                  AVG(CASE WHEN Cancelled=0 THEN Total END)           AS TicketPromedio,
                  SUM(CASE WHEN Cancelled=0 THEN Balance ELSE 0 END)  AS SaldoPorCobrar,
                  SUM(CASE WHEN Cancelled=1 THEN 1 ELSE 0 END) AS NumCanceladas
                FROM dbo.vwLBSDocCustomerInvoiceList
                WHERE Deleted = 0
                  AND CAST(DateDocument AS date) >= DATEADD(DAY, -@Dias, CAST(GETDATE() AS date))";
        // NumClientes also counts customers whose documents are cancelled. With no GROUP BY the
        // query returns one row even when no invoice matches, and its sums and average are then
        // null. The fallback applies only when no row is mapped.
        var row = await db.QueryFirstOrDefaultAsync<KpisDto>(sql, new { Dias = diasAtras });
        return row ?? new KpisDto();
    }
}
