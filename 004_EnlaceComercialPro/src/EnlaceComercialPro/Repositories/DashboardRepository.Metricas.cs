/*
 * Reads the dashboard figures of one company database: month and year-to-date totals of sales,
 * collections, cancellations, credit notes, expenses, purchases, received XML and counter-receipt
 * balances, plus the detail list behind each figure and a small notice catalogue kept in
 * CatAvisos. Every query builds its SQL text at call time: the docDocument date column found by
 * GetValidDateColumnAsync and optional client filter fragments are spliced in, while month, year
 * and client travel as Dapper parameters. ObtenerMetricasAsync chains several queries and calls
 * ObtenerVentasPorPlantaAsync for a single client, and ObtenerMetricasClienteAsync reuses the
 * client invoice list and the active notices. Reading and saving notices first create CatAvisos
 * when it is missing.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Repositories
{
    /// <summary>
    /// Dashboard queries plus the notice catalog. Each method opens its own SqlConnection on the
    /// current company's connection string and disposes it before returning.
    /// </summary>
    public partial class DashboardRepository : IDashboardRepository
    {
        /// <summary>
        /// Source of the connection string; nothing else on the context is read in this class.
        /// </summary>
        private readonly ICompanyContext _companyContext;

        /// <summary>
        /// Read on every use, so each new connection follows whatever company the context points to
        /// at that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        /// <summary>
        /// Only the company context is kept, so the connection target is decided per call through
        /// _connectionString and not fixed when the repository is built.
        /// </summary>
        public DashboardRepository(IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }

        /// <summary>
        /// Returns ObtenerMetricasAsync's result unchanged.
        /// </summary>
        public async Task<DashboardMetrics> ObtenerDashboardInteligenteAsync(int mes, int anio, int? clienteId = null)
        {
            return await ObtenerMetricasAsync(mes, anio, clienteId);
        }

        /// <summary>
        /// A null clienteId means all clients. The dashboard is built in several round trips on one
        /// connection: main batch, top clients, last-year comparison, goals, last-year
        /// counter-receipt balance and the monthly series.
        /// </summary>
        public async Task<DashboardMetrics> ObtenerMetricasAsync(int mes, int anio, int? clienteId = null)
        {
            // All queries of this method share this connection; it is never opened here, so Dapper
            // opens it for each call and closes it afterwards. In the main batch each month figure
            // filters on MONTH and YEAR of its own date and each year figure on months 1 to mes of
            // anio, so mes 3 covers months 1 to 3. Sales use the detected column, cancellations
            // use CancelledOn, and VentasFraude takes invoices issued in the month but cancelled
            // in a later one. View rows whose DateDocument text does not cast to DATETIME match no
            // month and are left out.
            using var db = new SqlConnection(_connectionString);
            
            // Detectar columna de fecha válida (excluyendo columnas de cancelación)
            string dateCol = await GetValidDateColumnAsync(db);
            
            // LÓGICA ESPECIAL PARA CLIENTES: No deben ver información de Compras/Gastos de nadie más
            // Se muestran como 0 cuando se filtra por un cliente específico (Id mayor a 0)
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";
            // cliFilter gets an alias prefix wherever a join makes BusinessEntityID ambiguous: f.
            // for collections joined to orgCustomer, m. for counter-receipt sums. comprasCliFilter
            // turns expenses, purchases, received XML and supplier payments to 0 for a positive
            // clienteId, so clienteId 7 gets 0 there while clienteId 0 keeps those company-wide
            // sums. ISNULL(NULLIF(Total, 0), SubTotal) uses SubTotal when Total is 0 or NULL.
            // CTE_DocsPre keeps one invoice per folio and receipt pair, preferring a Total above
            // 0.01, then a SAT UUID, then the highest DocumentID.
            string comprasCliFilter = (clienteId.HasValue && clienteId.Value > 0) ? " AND 1=0 " : "";

            // This batch always returns exactly one row. Every figure is a scalar variable or a
            // scalar subquery, and the final SELECT has no FROM, so metrics below is never null.
            var sql = $@"
                -- 1. Ventas y Cobranza base del periodo
                DECLARE @Ventas DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM docDocument WITH(NOLOCK) WHERE DocumentTypeID=5 AND CancelledOn IS NULL AND DeletedOn IS NULL AND MONTH({dateCol}) = @mes AND YEAR({dateCol}) = @anio {cliFilter});
                DECLARE @CanceladasMes DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM docDocument WITH(NOLOCK) WHERE DocumentTypeID=5 AND CancelledOn IS NOT NULL AND DeletedOn IS NULL AND MONTH(CancelledOn) = @mes AND YEAR(CancelledOn) = @anio {cliFilter});
                DECLARE @VentasFraude DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM docDocument WITH(NOLOCK) WHERE DocumentTypeID=5 AND CancelledOn IS NOT NULL AND DeletedOn IS NULL AND MONTH({dateCol}) = @mes AND YEAR({dateCol}) = @anio AND (YEAR(CancelledOn) > @anio OR (YEAR(CancelledOn) = @anio AND MONTH(CancelledOn) > @mes)) {cliFilter});
                DECLARE @NotasCreditoMes DECIMAL(18,2) = (SELECT ISNULL(SUM(ISNULL(NULLIF(Total, 0), SubTotal)), 0) FROM vwLBSDocCustomerCreditNoteList WITH(NOLOCK) WHERE MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @mes AND YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio {cliFilter});
                DECLARE @Cobranza DECIMAL(18,2) = (SELECT ISNULL(SUM(f.Amount), 0) FROM docFinancialOperation f INNER JOIN orgCustomer c WITH(NOLOCK) ON f.BusinessEntityID = c.BusinessEntityID WHERE f.DocumentTypeID=31 AND f.CancelledOn IS NULL AND f.DeletedOn IS NULL AND MONTH(f.DateOperation) = @mes AND YEAR(f.DateOperation) = @anio {cliFilter.Replace("BusinessEntityID", "f.BusinessEntityID")});
                DECLARE @GastosMes DECIMAL(18,2) = (SELECT ISNULL(SUM(ISNULL(NULLIF(Total, 0), SubTotal)), 0) FROM vwLBSDocFinancialExpenseList WITH(NOLOCK) WHERE MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @mes AND YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio {comprasCliFilter});
                DECLARE @ComprasMes DECIMAL(18,2) = (SELECT ISNULL(SUM(ISNULL(NULLIF(Total, 0), SubTotal)), 0) FROM vwLBSDocSupplierInvoiceList WITH(NOLOCK) WHERE MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @mes AND YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio {comprasCliFilter});
                DECLARE @XmlIngresosMes DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM vwLBSFinanceListaSATXMLRecibidos WITH(NOLOCK) WHERE TipoComprobante LIKE 'I%' AND MONTH(FechaEmision) = @mes AND YEAR(FechaEmision) = @anio {comprasCliFilter});
                DECLARE @XmlPagosMes DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM vwLBSFinanceListaSATXMLRecibidos WITH(NOLOCK) WHERE TipoComprobante LIKE 'P%' AND MONTH(FechaEmision) = @mes AND YEAR(FechaEmision) = @anio {comprasCliFilter});
                DECLARE @PagosMes DECIMAL(18,2) = (SELECT ISNULL(SUM(Amount), 0) FROM docFinancialOperation WITH(NOLOCK) WHERE DocumentTypeID IN (32, 24) AND CancelledOn IS NULL AND DeletedOn IS NULL AND MONTH(DateOperation) = @mes AND YEAR(DateOperation) = @anio {comprasCliFilter});
                
                DECLARE @VentasAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM docDocument WITH(NOLOCK) WHERE DocumentTypeID=5 AND CancelledOn IS NULL AND DeletedOn IS NULL AND YEAR({dateCol}) = @anio AND MONTH({dateCol}) <= @mes {cliFilter});
                DECLARE @CanceladasAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM docDocument WITH(NOLOCK) WHERE DocumentTypeID=5 AND CancelledOn IS NOT NULL AND DeletedOn IS NULL AND YEAR(CancelledOn) = @anio AND MONTH(CancelledOn) <= @mes {cliFilter});
                DECLARE @NotasCreditoAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(ISNULL(NULLIF(Total, 0), SubTotal)), 0) FROM vwLBSDocCustomerCreditNoteList WITH(NOLOCK) WHERE YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio AND MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) <= @mes {cliFilter});
                DECLARE @CobranzaAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(f.Amount), 0) FROM docFinancialOperation f INNER JOIN orgCustomer c WITH(NOLOCK) ON f.BusinessEntityID = c.BusinessEntityID WHERE f.DocumentTypeID=31 AND f.CancelledOn IS NULL AND f.DeletedOn IS NULL AND YEAR(f.DateOperation) = @anio AND MONTH(f.DateOperation) <= @mes {cliFilter.Replace("BusinessEntityID", "f.BusinessEntityID")});
                DECLARE @GastosAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(ISNULL(NULLIF(Total, 0), SubTotal)), 0) FROM vwLBSDocFinancialExpenseList WITH(NOLOCK) WHERE YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio AND MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) <= @mes {comprasCliFilter});
                DECLARE @ComprasAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(ISNULL(NULLIF(Total, 0), SubTotal)), 0) FROM vwLBSDocSupplierInvoiceList WITH(NOLOCK) WHERE YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio AND MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) <= @mes {comprasCliFilter});
                DECLARE @XmlIngresosAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM vwLBSFinanceListaSATXMLRecibidos WITH(NOLOCK) WHERE TipoComprobante LIKE 'I%' AND YEAR(FechaEmision) = @anio AND MONTH(FechaEmision) <= @mes {comprasCliFilter});
                DECLARE @XmlPagosAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(Total), 0) FROM vwLBSFinanceListaSATXMLRecibidos WITH(NOLOCK) WHERE TipoComprobante LIKE 'P%' AND YEAR(FechaEmision) = @anio AND MONTH(FechaEmision) <= @mes {comprasCliFilter});
                DECLARE @PagosAnio DECIMAL(18,2) = (SELECT ISNULL(SUM(Amount), 0) FROM docFinancialOperation WITH(NOLOCK) WHERE DocumentTypeID IN (32, 24) AND CancelledOn IS NULL AND DeletedOn IS NULL AND YEAR(DateOperation) = @anio AND MONTH(DateOperation) <= @mes {comprasCliFilter});
                
                -- 2. CTE para calcular la prioridad de UUID una sola vez por folio en CR
                ;WITH CTE_DocsPre AS (
                    SELECT df.IdContraRecibo, df.Folio, doc.Balance
                    FROM (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) df
                    CROSS APPLY (
                        SELECT TOP 1 doc.Balance
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE doc.Folio = df.Folio -- Match directo sin CAST
                          AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL
                          AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN doc.Total > 0.01 THEN 1 ELSE 0 END DESC,
                            CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                            doc.DocumentID DESC, 
                            doc.Total DESC
                    ) doc
                )
                SELECT 
                    ISNULL(@Ventas, 0) as VentasMes, 
                    (ISNULL(@Ventas, 0) - ISNULL(@NotasCreditoMes, 0)) as VentasNetasMes,
                    ISNULL(@Cobranza, 0) as CobranzaMes,
                    ISNULL(@CanceladasMes, 0) as CanceladasMes,
                    ISNULL(@VentasFraude, 0) as VentasCanceladasMesSiguiente,
                    ISNULL(@CanceladasAnio, 0) as CanceladasAño,
                    ISNULL(@NotasCreditoMes, 0) as NotasCreditoMes,
                    ISNULL(@NotasCreditoAnio, 0) as NotasCreditoAño,
                    ISNULL(@VentasAnio, 0) as VentasAño,
                    (ISNULL(@VentasAnio, 0) - ISNULL(@NotasCreditoAnio, 0)) as VentasNetasAño,
                    ISNULL(@CobranzaAnio, 0) as CobranzaAño,
                    ISNULL(@GastosMes, 0) as GastosMes,
                    ISNULL(@GastosAnio, 0) as GastosAño,
                    ISNULL(@ComprasMes, 0) as ComprasMes,
                    ISNULL(@ComprasAnio, 0) as ComprasAño,
                    ISNULL(@PagosMes, 0) as PagosMes,
                    ISNULL(@PagosAnio, 0) as PagosAño,
                    ISNULL(@XmlIngresosMes, 0) as XmlIngresosMes,
                    ISNULL(@XmlIngresosAnio, 0) as XmlIngresosAño,
                    ISNULL(@XmlPagosMes, 0) as XmlPagosMes,
                    ISNULL(@XmlPagosAnio, 0) as XmlPagosAño,
                    
                    -- Vencido CR (Saldo > 1.00 y fecha CR > 30 días)
                    ISNULL((SELECT SUM(cte.Balance) FROM CTE_DocsPre cte INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON cte.IdContraRecibo = m.IdContraRecibo WHERE cte.Balance > 1.00 AND DATEADD(day, 30, m.FechaCR) < GETDATE() {cliFilter.Replace("BusinessEntityID", "m.BusinessEntityID")}), 0) as SaldoVencidoCR,
                    
                    -- Vigente CR (Saldo > 1.00 y fecha CR <= 30 días)
                    ISNULL((SELECT SUM(cte.Balance) FROM CTE_DocsPre cte INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON cte.IdContraRecibo = m.IdContraRecibo WHERE cte.Balance > 1.00 AND DATEADD(day, 30, m.FechaCR) >= GETDATE() {cliFilter.Replace("BusinessEntityID", "m.BusinessEntityID")}), 0) as SaldoVigenteCR,
                    
                    -- Total CR (Vencido + Vigente)
                    ISNULL((SELECT SUM(cte.Balance) FROM CTE_DocsPre cte INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON cte.IdContraRecibo = m.IdContraRecibo WHERE cte.Balance > 1.00 {cliFilter.Replace("BusinessEntityID", "m.BusinessEntityID")}), 0) as SaldoTotalCR,

                    -- Vencido Facturas (Sin CR y más de 30 días)
                    ISNULL((SELECT SUM(doc.Balance) FROM docDocument doc LEFT JOIN ECP_DetalleFacturas d WITH(NOLOCK) ON doc.Folio = d.Folio WHERE doc.DocumentTypeID = 5 AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.Balance > 1.00 AND d.Folio IS NULL AND DATEADD(day, 30, doc.{dateCol}) < GETDATE() {cliFilter}), 0) as SaldoVencidoFacturas,
                    
                    5.2 as TendenciaVentas, 3.1 as TendenciaCobranza;
            ";

            // Columns map to DashboardMetrics by alias, so names such as CanceladasAño must match
            // property names. Dapper skips columns that have no matching property.
            var metrics = await db.QueryFirstOrDefaultAsync<DashboardMetrics>(sql, new { mes, anio, clienteId });

            // 2. Top Clientes
            if (clienteId.HasValue)
            {
                // For a single customer the list is built per plant from counter-receipts dated in
                // the month. Each entry shows the same amount as both invoice and counter-receipt,
                // at 100 percent, and no 15-row cut applies.
                var listPlantas = await ObtenerVentasPorPlantaAsync(clienteId.Value, mes, anio);
                // Rows arrive from ObtenerVentasPorPlantaAsync, which opens a separate connection,
                // already ordered by descending amount, and are appended in that order;
                // TopClientes and TopClientesCR are not filled in this branch.
                foreach (var p in listPlantas)
                {
                    // Nombre is the plant label, S/P when the counter-receipt had none, and
                    // BusinessEntityID is left unset. Because each plant's single amount feeds
                    // both sides, the invoice and counter-receipt columns always agree in this
                    // view.
                    metrics.TopClientesUnified.Add(new TopClienteUnified {
                        Nombre = p.Planta,
                        MontoFactura = p.Monto,
                        MontoCR = p.Monto,
                        PorcentajeFactura = 100,
                        PorcentajeCR = 100
                   });
                }
            }
            else 
            {
                // Solo calculamos Top Clientes Global si no es un cliente específico
                var sqlTopFacturas = $@"
                    SELECT doc.BusinessEntityID,
                        (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = doc.BusinessEntityID) as Nombre,
                        SUM(doc.Total) as Monto
                    FROM docDocument doc WITH(NOLOCK)
                    WHERE DocumentTypeID = 5 AND CancelledOn IS NULL AND DeletedOn IS NULL AND MONTH({dateCol}) = @mes AND YEAR({dateCol}) = @anio
                    GROUP BY doc.BusinessEntityID
                    ORDER BY Monto DESC";
                
                // Every client with uncancelled invoices in the month comes back, largest total
                // first; no row limit applies at this stage, the cut to 15 happens later on the
                // unified list. Nombre is the first OfficialName found for the entity, NULL when
                // orgBusinessEntity has none.
                var topListFacturas = await db.QueryAsync<TopClienteItem>(sqlTopFacturas, new { mes, anio });
                // Stored as a List so ForEach below and the lookups in the unification loop can
                // use it.
                metrics.TopClientes = topListFacturas.ToList();
                if (metrics.TopClientes.Any())
                {
                    // Percentages are relative to the largest client, not to the total: amounts
                    // 200 and 50 give 100 and 25.
                    var maxMonto = metrics.TopClientes.Max(x => x.Monto);
                    // A maximum of 0 becomes 1 to avoid dividing by zero, which leaves every
                    // percentage at 0.
                    if (maxMonto == 0) maxMonto = 1;
                    // Division runs in decimal before the cast to double, so 1 against a maximum
                    // of 3 gives about 33.33 rather than a truncated integer.
                    metrics.TopClientes.ForEach(x => x.PorcentajeRelativo = (double)(x.Monto / maxMonto * 100));
                }

                // Counter-receipts are chosen by FechaCR in the month and valued at each folio's
                // picked invoice Total, not its balance. The folio ranking matches CTE_DocsPre.
                var sqlTopCR = $@"
                    SELECT m.BusinessEntityID,
                        (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = m.BusinessEntityID) as Nombre,
                        SUM(doc.Total) as Monto
                    FROM (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                    CROSS APPLY (
                        SELECT TOP 1 doc.Total, doc.CancelledOn FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN doc.Total > 0.01 THEN 1 ELSE 0 END DESC,
                            CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                            doc.DocumentID DESC, 
                            doc.Total DESC
                    ) doc
                    WHERE MONTH(m.FechaCR) = @mes AND YEAR(m.FechaCR) = @anio
                    GROUP BY m.BusinessEntityID
                    ORDER BY Monto DESC";

                // Runs on the same connection after the invoice ranking; clients here are those
                // whose counter-receipts are dated in the month, whatever the month of the
                // invoices those receipts contain.
                var topListCR = await db.QueryAsync<TopClienteItem>(sqlTopCR, new { mes, anio });
                metrics.TopClientesCR = topListCR.ToList();
                // With an empty list the maximum defaults to 1 and the loop below does nothing. On
                // the same scale as invoices, 300 against a maximum of 600 gives 50.
                decimal maxMontoCR = metrics.TopClientesCR.Any() ? metrics.TopClientesCR.Max(x => x.Monto) : 1;
                // Needed besides the default above: a non-empty list whose largest amount is 0
                // would otherwise divide by zero, and decimal division by zero throws.
                if (maxMontoCR == 0) maxMontoCR = 1;
                // Here the multiplication by 100 comes before the division, the reverse of the
                // invoice list; with 300 and 600 both orders give 50.
                foreach(var item in metrics.TopClientesCR) item.PorcentajeRelativo = (double)(item.Monto * 100 / maxMontoCR);

                // Unificar los tops basados en la unión de BusinessEntityID
                var allIds = metrics.TopClientes.Select(x => x.BusinessEntityID).Union(metrics.TopClientesCR.Select(x => x.BusinessEntityID)).Distinct();
                // Builds one unified row per client found in either list. The name comes from the
                // invoice list when present; a missing side contributes 0 amount and 0 percent.
                foreach (var id in allIds)
                {
                    // Each list was grouped by BusinessEntityID in SQL, so an id appears at most
                    // once per list and FirstOrDefault finds its only row or null.
                    var itemF = metrics.TopClientes.FirstOrDefault(x => x.BusinessEntityID == id);
                    var itemC = metrics.TopClientesCR.FirstOrDefault(x => x.BusinessEntityID == id);
                    
                    // Clients found only in the counter-receipt list carry MontoFactura 0, so the
                    // descending sort on invoice amount that follows places them last and they are
                    // the first removed by the cut to 15. BusinessEntityID is set here, unlike the
                    // single-client branch.
                    metrics.TopClientesUnified.Add(new TopClienteUnified {
                        BusinessEntityID = id,
                        Nombre = itemF?.Nombre ?? itemC?.Nombre,
                        MontoFactura = itemF?.Monto ?? 0,
                        MontoCR = itemC?.Monto ?? 0,
                        PorcentajeFactura = itemF?.PorcentajeRelativo ?? 0,
                        PorcentajeCR = itemC?.PorcentajeRelativo ?? 0
                    });
                }
                
                // Limitar a los Top 15 más relevantes por Monto Factura
                metrics.TopClientesUnified = metrics.TopClientesUnified.OrderByDescending(x => x.MontoFactura).Take(15).ToList();
            }

            // EsComparativoMTD is true only when the requested month is the current month by the
            // application clock. Last year's figures are then cut at today's day number, so on day
            // 12 they cover days 1 to 12. For any other month they cover the whole month.
            int anioAnt = anio - 1;
            // The month and year test uses this process's clock, while the day cut inside the SQL
            // uses the database's GETDATE(). anioAnt feeds @anioAnt in both the comparison query
            // and the counter-receipt base query below.
            metrics.EsComparativoMTD = (mes == DateTime.Now.Month && anio == DateTime.Now.Year);
            // dateFilterPrev must stay a plain, non-interpolated string. Its {0} has to survive
            // until string.Format puts in each query's own date expression; making it interpolated
            // would break that substitution.
            string dateFilterPrev = metrics.EsComparativoMTD ? " AND DAY({0}) <= DAY(GETDATE())" : "";

            // The collection figure here has no orgCustomer join, so cliFilter needs no prefix.
            // Expenses and purchases come back 0 in a customer view, as in the main batch.
            var sqlPrev = $@"
                SELECT 
                    (SELECT ISNULL(SUM(Total), 0) FROM docDocument WITH(NOLOCK) WHERE DocumentTypeID=5 AND CancelledOn IS NULL AND DeletedOn IS NULL AND MONTH({dateCol}) = @mes AND YEAR({dateCol}) = @anioAnt {string.Format(dateFilterPrev, dateCol)} {cliFilter}) as v,
                    (SELECT ISNULL(SUM(Amount), 0) FROM docFinancialOperation WITH(NOLOCK) WHERE DocumentTypeID=31 AND CancelledOn IS NULL AND DeletedOn IS NULL AND MONTH(DateOperation) = @mes AND YEAR(DateOperation) = @anioAnt {string.Format(dateFilterPrev, "DateOperation")} {cliFilter}) as c,
                    (SELECT ISNULL(SUM(ISNULL(NULLIF(Total, 0), SubTotal)), 0) FROM vwLBSDocFinancialExpenseList WITH(NOLOCK) WHERE MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @mes AND YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anioAnt {string.Format(dateFilterPrev, "TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)")} {comprasCliFilter}) as gastos,
                    (SELECT ISNULL(SUM(ISNULL(NULLIF(Total, 0), SubTotal)), 0) FROM vwLBSDocSupplierInvoiceList WITH(NOLOCK) WHERE MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @mes AND YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anioAnt {string.Format(dateFilterPrev, "TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)")} {comprasCliFilter}) as compras";
            // Dapper fills the tuple by position, so v, c, gastos and compras must stay in the
            // SELECT's column order.
            var prevData = await db.QueryFirstOrDefaultAsync<(decimal v, decimal c, decimal gastos, decimal compras)>(sqlPrev, new { mes, anioAnt, clienteId });
            // The comparison SELECT has no FROM, so one row always comes back and each of the four
            // values defaults to 0 through ISNULL.
            metrics.VentasMesAnteriorAnio = prevData.v;
            // This collection figure has no orgCustomer join, unlike CobranzaMes, so it sums type
            // 31 operations of any entity in last year's month; the comparison is not limited to
            // the same set of entities.
            metrics.CobranzaMesAnteriorAnio = prevData.c;
            metrics.GastosMesAnteriorAnio = prevData.gastos;
            metrics.ComprasMesAnteriorAnio = prevData.compras;

            // A stored goal is used only when its text parses as a decimal under the current
            // culture and is above 0. Otherwise the goal is last year's same month plus 15
            // percent, so 100,000 gives 115,000. When EsComparativoMTD is set, that base covers
            // last year's month only up to today's day.
            var metaManual = await db.QueryFirstOrDefaultAsync<string>("SELECT Valor FROM ECP_Configuracion WHERE Clave = 'PARAM_META_VENTAS_MES_GLOBAL'");
            // A missing configuration row gives null and takes the derived branch, as do
            // non-numeric text and a stored 0. MetaVentasManual tells callers which branch
            // produced the goal.
            if (!string.IsNullOrEmpty(metaManual) && decimal.TryParse(metaManual, out decimal valMetaV) && valMetaV > 0) {
                metrics.MetaVentasMes = valMetaV;
                metrics.MetaVentasManual = true;
            } else {
                // The base is VentasMesAnteriorAnio read just above, so when last year's month had
                // no sales the derived goal is 0.
                metrics.MetaVentasMes = metrics.VentasMesAnteriorAnio * 1.15m;
                metrics.MetaVentasManual = false;
            }

            // Collections follow the same rule under their own key. The two goals are independent,
            // so one can be manual while the other is derived.
            var metaManualC = await db.QueryFirstOrDefaultAsync<string>("SELECT Valor FROM ECP_Configuracion WHERE Clave = 'PARAM_META_COBRANZA_MES_GLOBAL'");
            // A text such as -5 parses but fails the positive check and falls back to the derived
            // goal, like an empty or unreadable value.
            if (!string.IsNullOrEmpty(metaManualC) && decimal.TryParse(metaManualC, out decimal valMetaC) && valMetaC > 0) {
                metrics.MetaCobranzaMes = valMetaC;
                metrics.MetaCobranzaManual = true;
            } else {
                // Uses CobranzaMesAnteriorAnio, which already carries the day cut when
                // EsComparativoMTD is set.
                metrics.MetaCobranzaMes = metrics.CobranzaMesAnteriorAnio * 1.15m;
                metrics.MetaCobranzaManual = false;
            }

            // Base Comparativa de Saldo Total CR (Mes y Año Exacto Anterior)
            var sqlSaldoBase = $@"
                SELECT ISNULL(SUM(doc.Balance), 0) 
                FROM (SELECT DISTINCT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK)) d
                CROSS APPLY (
                    SELECT TOP 1 doc.Balance, doc.CancelledOn FROM docDocument doc WITH(NOLOCK) 
                    LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                    WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                    ORDER BY 
                        CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                        doc.Total DESC, 
                        doc.DocumentID DESC
                ) doc
                INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                WHERE doc.Balance > 1.00 AND MONTH(m.FechaCR) = @mes AND YEAR(m.FechaCR) = @anioAnt {cliFilter.Replace("BusinessEntityID", "m.BusinessEntityID")}";
            // Counts counter-receipts dated in the same month one year earlier, valued at each
            // folio's current balance rather than its balance back then. The folio pick here
            // prefers a SAT UUID first, then the larger Total, then the highest DocumentID.
            metrics.SaldoTotalCRAnioAnterior = await db.ExecuteScalarAsync<decimal>(sqlSaldoBase, new { mes, anioAnt, clienteId });

            // Series para la Gráfica
            var sqlSeries = $@"
                SELECT 
                    m.Mes,
                    SUM(m.V) as Ventas,
                    SUM(m.VCorte) as VentasCorte,
                    SUM(m.C) as Cobranza,
                    SUM(m.CCorte) as CobranzaCorte,
                    SUM(m.GST) as Gastos,
                    SUM(m.CMP) as Compras
                FROM (
                    SELECT MONTH({dateCol}) as Mes, 
                           CASE WHEN CancelledOn IS NULL THEN Total ELSE 0 END as V, 
                           CASE WHEN CancelledOn IS NULL OR CancelledOn > DATEADD(month, 1, DATEFROMPARTS(@anio, MONTH({dateCol}), 5)) THEN Total ELSE 0 END as VCorte,
                           0 as C, 0 as CCorte, 0 as GST, 0 as CMP 
                    FROM docDocument WITH(NOLOCK) WHERE DocumentTypeID=5 AND DeletedOn IS NULL AND YEAR({dateCol}) = @anio {cliFilter}
                    UNION ALL
                    SELECT MONTH(DateOperation) as Mes, 
                           0 as V, 0 as VCorte, 
                           CASE WHEN CancelledOn IS NULL THEN Amount ELSE 0 END as C, 
                           CASE WHEN CancelledOn IS NULL OR CancelledOn > DATEADD(month, 1, DATEFROMPARTS(@anio, MONTH(DateOperation), 5)) THEN Amount ELSE 0 END as CCorte,
                           0 as GST, 0 as CMP 
                    FROM docFinancialOperation WITH(NOLOCK) WHERE DocumentTypeID=31 AND DeletedOn IS NULL AND YEAR(DateOperation) = @anio {cliFilter}
                    UNION ALL
                    SELECT MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) as Mes, 0 as V, 0 as VCorte, 0 as C, 0 as CCorte, ISNULL(NULLIF(Total, 0), SubTotal) as GST, 0 as CMP FROM vwLBSDocFinancialExpenseList WITH(NOLOCK) WHERE YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio {comprasCliFilter}
                    UNION ALL
                    SELECT MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) as Mes, 0 as V, 0 as VCorte, 0 as C, 0 as CCorte, 0 as GST, ISNULL(NULLIF(Total, 0), SubTotal) as CMP FROM vwLBSDocSupplierInvoiceList WITH(NOLOCK) WHERE YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio {comprasCliFilter}
                ) m
                GROUP BY m.Mes
                ORDER BY m.Mes";
            // Only months of @anio that have rows come back; a month with no activity is absent,
            // not zero.
            var series = await db.QueryAsync<MonthlyAccumulation>(sqlSeries, new { anio, clienteId });
            // In the series query VCorte and CCorte keep a cancelled row when the cancellation
            // came after day 5 of the month following the row's month: a month 3 invoice cancelled
            // on day 10 of month 4 counts in VentasCorte but not in Ventas, while one cancelled on
            // day 3 of month 4 counts in neither. For month 12 the cut is day 5 of the next year's
            // month 1. Deleted rows are excluded, and for a positive client the expense and
            // purchase branches return no rows, so Gastos and Compras read 0.
            metrics.AcumuladoMensual = series.ToList();

            // Asignar nombres de mes
            string[] mesesNombres = { "", "Ene", "Feb", "Mar", "Abr", "May", "Jun", "Jul", "Ago", "Sep", "Oct", "Nov", "Dic" };
            // The name array starts with an empty entry so a month number indexes it directly. A
            // row outside 1 to 12 keeps no name.
            foreach (var d in metrics.AcumuladoMensual) {
                if (d.Mes >= 1 && d.Mes <= 12) d.NombreMes = mesesNombres[d.Mes];
            }

            return metrics;
        }

        /// <summary>
        /// Ingresos sums uncancelled invoice totals per month and Egresos sums type 31 operations
        /// joined to orgCustomer, the same rule as CobranzaMes, so both series come from
        /// customer-side documents.
        /// </summary>
        public async Task<IEnumerable<ChartDataPoint>> ObtenerDatosGraficaAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            // The detected column is looked up on every call, through a separate query sent before
            // the chart query.
            string dateCol = await GetValidDateColumnAsync(db);
            // Left unprefixed because the invoice subquery reads docDocument alone.
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";
            // Needs the f. prefix because orgCustomer also has a BusinessEntityID column.
            string cliFilterCost = clienteId.HasValue ? " AND f.BusinessEntityID = @clienteId " : "";
            
            // Returns six points: the selected month and the five before it, oldest first,
            // crossing year boundaries. Month 2 gives months 9 to 12 of the previous year, then 1
            // and 2. Every month appears, with 0 where nothing matched, because each amount is a
            // scalar subquery over MesesRange.
            var sql = $@"
                DECLARE @endDate DATE = DATEFROMPARTS(@anio, @mes, 1);
                ;WITH MesesCTE AS (
                    SELECT 0 AS Offset
                    UNION ALL SELECT 1 UNION ALL SELECT 2
                    UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5
                ),
                MesesRange AS (
                    SELECT
                        DATEADD(MONTH, -Offset, @endDate) AS MesInicio,
                        YEAR(DATEADD(MONTH, -Offset, @endDate)) AS Anio,
                        MONTH(DATEADD(MONTH, -Offset, @endDate)) AS Mes
                    FROM MesesCTE
                )
                SELECT
                    CASE m.Mes
                        WHEN 1 THEN 'Ene' WHEN 2 THEN 'Feb' WHEN 3 THEN 'Mar' WHEN 4 THEN 'Abr'
                        WHEN 5 THEN 'May' WHEN 6 THEN 'Jun' WHEN 7 THEN 'Jul' WHEN 8 THEN 'Ago'
                        WHEN 9 THEN 'Sep' WHEN 10 THEN 'Oct' WHEN 11 THEN 'Nov' WHEN 12 THEN 'Dic'
                    END AS Etiqueta,
                    ISNULL((
                        SELECT SUM(Total)
                        FROM docDocument WITH(NOLOCK)
                        WHERE DocumentTypeID = 5
                          AND CancelledOn IS NULL
                          AND DeletedOn IS NULL
                          AND MONTH({dateCol}) = m.Mes
                          AND YEAR({dateCol}) = m.Anio
                          {cliFilter}
                    ), 0) AS Ingresos,
                    ISNULL((
                        SELECT SUM(f.Amount)
                        FROM docFinancialOperation f WITH(NOLOCK)
                        INNER JOIN orgCustomer c WITH(NOLOCK) ON f.BusinessEntityID = c.BusinessEntityID
                        WHERE f.DocumentTypeID = 31
                          AND f.CancelledOn IS NULL
                          AND f.DeletedOn IS NULL
                          AND MONTH(f.DateOperation) = m.Mes
                          AND YEAR(f.DateOperation) = m.Anio
                          {cliFilterCost}
                    ), 0) AS Egresos
                FROM MesesRange m
                ORDER BY m.MesInicio ASC;
            ";

            // @endDate is day 1 of the chosen month, built with DATEFROMPARTS; a mes outside 1 to
            // 12 makes SQL Server raise an error instead of returning points.
            return await db.QueryAsync<ChartDataPoint>(sql, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerMovimientosRecientesAsync(int mes, int anio, int? clienteId = null)
        {
            return Enumerable.Empty<MovimientoReciente>();
        }

        /// <summary>
        /// Also used by ObtenerMetricasClienteAsync for its recent movements, with the same mes and
        /// anio it received.
        /// </summary>
        public async Task<IEnumerable<MovimientoReciente>> ObtenerFacturasClienteAsync(int idCliente, int mes, int anio)
        {
            using var db = new SqlConnection(_connectionString);
            // The detected column both filters the month and year and orders the rows newest
            // first.
            string dateCol = await GetValidDateColumnAsync(db);
            
            // A mes or anio of 0 drops that filter, so 0 and 0 list every invoice of the client.
            // Cancelled invoices stay in the list; deleted ones do not.
            string sql = $@"
                SELECT doc.Folio, doc.Total as Monto, doc.{dateCol} as Fecha,
                    CASE 
                        WHEN (doc.CancelledOn IS NOT NULL AND doc.CancelledOn > '1950-01-01') THEN 'Cancelado'
                        WHEN cfd.CFDStatusID IS NULL THEN 'Borrador'
                        WHEN doc.Balance <= 1.00 THEN 'Pagado'
                        ELSE 'Sin Pago'
                    END as Estado,
                    'Factura' as Tipo,
                    m.IdContraRecibo as IdContraRecibo,
                    m.FechaCR as ContraReciboFecha
                FROM docDocument doc WITH(NOLOCK)
                LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON doc.DocumentID = cfd.DocumentID
                LEFT JOIN (SELECT Folio, MAX(IdContraRecibo) as IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio) d ON doc.Folio = d.Folio
                LEFT JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                WHERE doc.DocumentTypeID = 5 AND doc.BusinessEntityID = @idCliente AND doc.DeletedOn IS NULL AND doc.ModuleID = 21
                  AND (@mes = 0 OR MONTH(doc.{dateCol}) = @mes) 
                  AND (@anio = 0 OR YEAR(doc.{dateCol}) = @anio)
                ORDER BY doc.{dateCol} DESC";

            // Estado is decided in order: a cancellation date after 1950 wins, then a missing
            // docDocumentCFD row gives Borrador, then a balance of 1.00 or less gives Pagado, else
            // Sin Pago. Only ModuleID 21 invoices are listed. The receipt shown is the highest
            // IdContraRecibo whose detail lists the folio, matched by folio alone, and
            // ContraReciboFecha is that receipt's FechaCR.
            return await db.QueryAsync<MovimientoReciente>(sql, new { idCliente, mes, anio });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerCRsClienteAsync(int idCliente, int mes, int anio)
        {
            using var db = new SqlConnection(_connectionString);
            // Returns one row per counter-receipt of the client dated in the month, labelled CR-
            // plus its number. Unlike the invoice list, 0 is not a wildcard for mes or anio here.
            var sql = @"
                SELECT 
                    'CR-' + CAST(m.IdContraRecibo AS VARCHAR) as Folio,
                    SUM(doc.Total) as Monto,
                    m.FechaCR as Fecha,
                    'Vigente' as Estado,
                    'ContraRecibo' as Tipo
                FROM ECP_ContraRecibos m WITH(NOLOCK)
                INNER JOIN (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d ON m.IdContraRecibo = d.IdContraRecibo
                CROSS APPLY (
                    SELECT TOP 1 doc.Total, doc.CancelledOn FROM docDocument doc WITH(NOLOCK) 
                    LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                    WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                    ORDER BY 
                        CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                        doc.Total DESC, 
                        doc.DocumentID DESC
                ) doc
                WHERE m.BusinessEntityID = @idCliente AND MONTH(m.FechaCR) = @mes AND YEAR(m.FechaCR) = @anio
                GROUP BY m.IdContraRecibo, m.FechaCR
                ORDER BY m.FechaCR DESC";
            // A receipt whose folios have no live invoice produces no CROSS APPLY row and
            // disappears from the list; a folio listed twice on one receipt counts once, because
            // the details are grouped by folio and receipt first.
            return await db.QueryAsync<MovimientoReciente>(sql, new { idCliente, mes, anio });
        }

        public async Task<IEnumerable<TopPlantaItem>> ObtenerVentasPorPlantaAsync(int idCliente, int mes, int anio)
        {
            using var db = new SqlConnection(_connectionString);
            // Counter-receipts without a Planta are grouped under S/P. Amounts are invoice Totals,
            // not balances. A folio counts once per counter-receipt, and again if it sits on two
            // counter-receipts of the month.
            var sql = @"
                SELECT 
                    ISNULL(m.Planta, 'S/P') as Planta,
                    SUM(doc.Total) as Monto
                FROM ECP_ContraRecibos m WITH(NOLOCK)
                INNER JOIN (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d ON m.IdContraRecibo = d.IdContraRecibo
                CROSS APPLY (
                    SELECT TOP 1 doc.Total, doc.CancelledOn FROM docDocument doc WITH(NOLOCK) 
                    LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                    WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                    ORDER BY 
                        CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                        doc.Total DESC, 
                        doc.DocumentID DESC
                ) doc
                WHERE m.BusinessEntityID = @idCliente AND MONTH(m.FechaCR) = @mes AND YEAR(m.FechaCR) = @anio
                GROUP BY m.Planta
                ORDER BY Monto DESC";
            // Totals are grouped per Planta value, and ObtenerMetricasAsync turns each group into
            // one unified top row for the single-client view.
            return await db.QueryAsync<TopPlantaItem>(sql, new { idCliente, mes, anio });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string dateCol = await GetValidDateColumnAsync(db);
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";

            // Cancelled invoices appear in the list, but ClientTotals counts only uncancelled
            // ones, so MontoTotal leaves them out. A client whose invoices that month are all
            // cancelled has no ClientTotals row and is absent.
            var sql = $@"
                WITH ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Total) as TotalGeneral
                    FROM docDocument WITH(NOLOCK)
                    WHERE DocumentTypeID = 5 AND CancelledOn IS NULL AND DeletedOn IS NULL
                      AND MONTH({dateCol}) = @mes AND YEAR({dateCol}) = @anio {cliFilter}
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    doc.Folio, 
                    (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = doc.BusinessEntityID) as Cliente,
                    doc.Total as Monto,
                    doc.{dateCol} as Fecha,
                    CASE 
                        WHEN (doc.CancelledOn IS NOT NULL AND doc.CancelledOn > '1950-01-01') THEN 'Cancelado'
                        WHEN cfd.CFDStatusID IS NULL THEN 'Borrador'
                        WHEN doc.Balance <= 1.00 THEN 'Pagado'
                        ELSE 'Sin Pago'
                    END as Estado,
                    'Factura' as Tipo,
                    ISNULL(ct.TotalGeneral, 0) as MontoTotal,
                    ISNULL(sat.UUID, cfd.CFDIFolioFiscal) as UUID,
                    CASE 
                        WHEN (doc.CancelledOn IS NOT NULL AND doc.CancelledOn > '1950-01-01') 
                          OR (sat.FechaCancelacion IS NOT NULL AND sat.FechaCancelacion > '1950-01-01') 
                          THEN 1 ELSE 0 
                    END as EsCancelada,
                    df.IdContraRecibo as IdContraRecibo
                FROM docDocument doc WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON doc.BusinessEntityID = ct.BusinessEntityID
                LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON doc.DocumentID = cfd.DocumentID
                LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                LEFT JOIN (
                    SELECT df.Folio, m.BusinessEntityID, MAX(df.IdContraRecibo) as IdContraRecibo 
                    FROM ECP_DetalleFacturas df WITH(NOLOCK)
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON df.IdContraRecibo = m.IdContraRecibo 
                    GROUP BY df.Folio, m.BusinessEntityID
                ) df ON doc.Folio = df.Folio AND doc.BusinessEntityID = df.BusinessEntityID
                WHERE doc.DocumentTypeID = 5 AND doc.DeletedOn IS NULL AND doc.ModuleID = 21
                  AND MONTH(doc.{dateCol}) = @mes AND YEAR(doc.{dateCol}) = @anio {cliFilter}
                ORDER BY ISNULL(ct.TotalGeneral, 0) DESC, doc.BusinessEntityID, doc.{dateCol} DESC";

            // Estado uses the same order as the client invoice list, while EsCancelada also looks
            // at the SAT cancellation date, so a row can read Pagado with EsCancelada 1.
            // ClientTotals does not carry the ModuleID 21 condition the listed rows have. Ordering
            // by client total, then BusinessEntityID, then newest date keeps each client's rows
            // together.
            return await db.QueryAsync<MovimientoReciente>(sql, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerCanceladasPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";

            // Rows are selected and dated by cancellation month whatever the issue date, matching
            // CanceladasMes. Fecha is the cancellation date.
            var sql = $@"
                WITH ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Total) as TotalGeneral
                    FROM docDocument WITH(NOLOCK)
                    WHERE DocumentTypeID = 5 AND CancelledOn IS NOT NULL AND DeletedOn IS NULL
                      AND MONTH(CancelledOn) = @mes AND YEAR(CancelledOn) = @anio {cliFilter}
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    doc.Folio, 
                    (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = doc.BusinessEntityID) as Cliente,
                    doc.Total as Monto,
                    doc.CancelledOn as Fecha,
                    'Cancelado' as Estado,
                    'Factura Cancelada' as Tipo,
                    ISNULL(ct.TotalGeneral, 0) as MontoTotal,
                    ISNULL(sat.UUID, cfd.CFDIFolioFiscal) as UUID,
                    1 as EsCancelada,
                    df.IdContraRecibo as IdContraRecibo
                FROM docDocument doc WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON doc.BusinessEntityID = ct.BusinessEntityID
                LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON doc.DocumentID = cfd.DocumentID
                LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                LEFT JOIN (
                    SELECT df.Folio, m.BusinessEntityID, MAX(df.IdContraRecibo) as IdContraRecibo 
                    FROM ECP_DetalleFacturas df WITH(NOLOCK)
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON df.IdContraRecibo = m.IdContraRecibo 
                    GROUP BY df.Folio, m.BusinessEntityID
                ) df ON doc.Folio = df.Folio AND doc.BusinessEntityID = df.BusinessEntityID
                WHERE doc.DocumentTypeID = 5 AND doc.CancelledOn IS NOT NULL AND doc.DeletedOn IS NULL AND doc.ModuleID = 21
                  AND MONTH(doc.CancelledOn) = @mes AND YEAR(doc.CancelledOn) = @anio {cliFilter}
                ORDER BY ISNULL(ct.TotalGeneral, 0) DESC, doc.BusinessEntityID, doc.CancelledOn DESC";

            // MontoTotal is the client's total of invoices cancelled in the month, summed without
            // the ModuleID 21 condition applied to the rows. IdContraRecibo still shows the
            // receipt that lists the folio even though the invoice is cancelled.
            return await db.QueryAsync<MovimientoReciente>(sql, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerFraudesPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string dateCol = await GetValidDateColumnAsync(db);
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";

            // Lists invoices issued in the month whose cancellation falls in a later month,
            // matching VentasFraude. A cancellation in the same month is excluded. Fecha is the
            // cancellation date, not the issue date.
            var sql = $@"
                WITH ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Total) as TotalGeneral
                    FROM docDocument WITH(NOLOCK)
                    WHERE DocumentTypeID = 5 AND CancelledOn IS NOT NULL AND DeletedOn IS NULL
                      AND MONTH({dateCol}) = @mes AND YEAR({dateCol}) = @anio 
                      AND (YEAR(CancelledOn) > @anio OR (YEAR(CancelledOn) = @anio AND MONTH(CancelledOn) > @mes)) {cliFilter}
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    doc.Folio, 
                    (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = doc.BusinessEntityID) as Cliente,
                    doc.Total as Monto,
                    doc.CancelledOn as Fecha,
                    'Fraude' as Estado,
                    'Venta a Destiempo' as Tipo,
                    ISNULL(ct.TotalGeneral, 0) as MontoTotal,
                    ISNULL(sat.UUID, cfd.CFDIFolioFiscal) as UUID,
                    1 as EsCancelada,
                    df.IdContraRecibo as IdContraRecibo
                FROM docDocument doc WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON doc.BusinessEntityID = ct.BusinessEntityID
                LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON doc.DocumentID = cfd.DocumentID
                LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                LEFT JOIN (
                    SELECT df.Folio, m.BusinessEntityID, MAX(df.IdContraRecibo) as IdContraRecibo 
                    FROM ECP_DetalleFacturas df WITH(NOLOCK)
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON df.IdContraRecibo = m.IdContraRecibo 
                    GROUP BY df.Folio, m.BusinessEntityID
                ) df ON doc.Folio = df.Folio AND doc.BusinessEntityID = df.BusinessEntityID
                WHERE doc.DocumentTypeID = 5 AND doc.CancelledOn IS NOT NULL AND doc.DeletedOn IS NULL AND doc.ModuleID = 21
                  AND MONTH(doc.{dateCol}) = @mes AND YEAR(doc.{dateCol}) = @anio 
                  AND (YEAR(doc.CancelledOn) > @anio OR (YEAR(doc.CancelledOn) = @anio AND MONTH(doc.CancelledOn) > @mes)) {cliFilter}
                ORDER BY ISNULL(ct.TotalGeneral, 0) DESC, doc.BusinessEntityID, doc.CancelledOn DESC";

            // The YEAR test lets the cancellation fall in a later year: with mes 12, an invoice
            // cancelled in month 1 of the next year qualifies, while one cancelled later within
            // month 12 does not.
            return await db.QueryAsync<MovimientoReciente>(sql, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerNotasCreditoPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";

            // Totals are grouped by name, not by ID. A NULL name becomes Sistema on both sides of
            // the join, because NULL never equals NULL and those rows would otherwise lose their
            // total. Two clients with the same name share one total.
            var sql = $@"
                WITH ClientTotals AS (
                    SELECT ISNULL(BusinessEntityName, 'Sistema') as Proveedor, SUM(ISNULL(NULLIF(Total, 0), SubTotal)) as TotalGeneral
                    FROM vwLBSDocCustomerCreditNoteList WITH(NOLOCK)
                    WHERE MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @mes 
                      AND YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio {cliFilter}
                    GROUP BY ISNULL(BusinessEntityName, 'Sistema')
                )
                SELECT 
                    doc.DocFolio as Folio, 
                    doc.BusinessEntityName as Cliente,
                    ISNULL(NULLIF(doc.Total, 0), doc.SubTotal) as Monto,
                    ISNULL(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME), GETDATE()) as Fecha,
                    'Aplicada' as Estado,
                    'Nota de Crédito' as Tipo,
                    ISNULL(ct.TotalGeneral, 0) as MontoTotal,
                    NULL as UUID,
                    0 as EsCancelada,
                    NULL as IdContraRecibo
                FROM vwLBSDocCustomerCreditNoteList doc WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON ISNULL(doc.BusinessEntityName, 'Sistema') = ct.Proveedor
                WHERE MONTH(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME)) = @mes 
                  AND YEAR(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME)) = @anio {cliFilter}
                ORDER BY ISNULL(ct.TotalGeneral, 0) DESC, doc.BusinessEntityName, doc.DateDocument DESC";
            
            // UUID and IdContraRecibo are NULL, EsCancelada is 0 and Estado is Aplicada on every
            // row; the client filter uses the view's BusinessEntityID column while the totals are
            // grouped by name.
            return await db.QueryAsync<MovimientoReciente>(sql, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerPagosPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";

            // The outer query aliases the table as f, so it gets the prefixed form, while
            // ClientTotals reads the table alone and uses the bare one.
            string cliFilterF = clienteId.HasValue ? " AND f.BusinessEntityID = @clienteId " : "";
            // Only uncancelled type 31 operations are listed. FolioREP joins prefix and number
            // with a space, so a NULL prefix leaves a leading space.
            var sqlPagos = $@"
                WITH ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Amount) as TotalGeneral
                    FROM docFinancialOperation WITH(NOLOCK)
                    WHERE DocumentTypeID = 31 AND CancelledOn IS NULL 
                      AND MONTH(DateOperation) = @mes AND YEAR(DateOperation) = @anio {cliFilter}
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    f.FinancialOperationID,
                    f.DocumentNumber as Folio,
                    ISNULL(f.FolioPrefix, '') + ' ' + f.DocumentNumber as FolioREP,
                    (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = f.BusinessEntityID) as Cliente,
                    f.Amount as Monto,
                    f.DateOperation as Fecha,
                    'Validado' as Estado,
                    'Pago' as Tipo,
                    NULL as UUID,
                    CASE WHEN f.CancelledOn IS NOT NULL THEN 1 ELSE 0 END as EsCancelada,
                    ISNULL(ct.TotalGeneral, 0) as MontoTotal
                FROM docFinancialOperation f WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON f.BusinessEntityID = ct.BusinessEntityID
                WHERE f.DocumentTypeID = 31 AND f.CancelledOn IS NULL
                  AND MONTH(f.DateOperation) = @mes AND YEAR(f.DateOperation) = @anio {cliFilterF}
                ORDER BY ISNULL(ct.TotalGeneral, 0) DESC, f.BusinessEntityID, f.DateOperation DESC";
            
            // Rows of one client stay together: largest client total first, then BusinessEntityID,
            // then newest DateOperation within the client.
            return await db.QueryAsync<MovimientoReciente>(sqlPagos, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerPagosProveedoresPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";

            // Prefixed for the outer alias f; both parts keep only view rows with DocRecipientID
            // 2, CoefPayment 1 and Cancelled 0.
            string cliFilterF = clienteId.HasValue ? " AND f.BusinessEntityID = @clienteId " : "";
            // The payment-view filters must stay identical in ClientTotals and the outer query.
            // Otherwise rows lose their total through the inner join and vanish.
            var sqlPagosProv = $@"
                WITH ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Amount) as TotalGeneral
                    FROM vwLBSDocFinancialPaymentBase WITH(NOLOCK)
                    WHERE DocRecipientID = 2 AND CoefPayment = 1 AND Cancelled = 0 
                      AND MONTH(DateOperation) = @mes AND YEAR(DateOperation) = @anio {cliFilter}
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    f.FinancialOperationID,
                    f.DocFolio as Folio,
                    f.DocFolio as FolioREP,
                    f.BusinessEntityName as Cliente,
                    f.Amount as Monto,
                    f.DateOperation as Fecha,
                    'Validado' as Estado,
                    'Pago a Proveedor' as Tipo,
                    NULL as UUID,
                    f.Cancelled as EsCancelada,
                    ISNULL(ct.TotalGeneral, 0) as MontoTotal
                FROM vwLBSDocFinancialPaymentBase f WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON f.BusinessEntityID = ct.BusinessEntityID
                WHERE f.DocRecipientID = 2 AND f.CoefPayment = 1 AND f.Cancelled = 0
                  AND MONTH(f.DateOperation) = @mes AND YEAR(f.DateOperation) = @anio {cliFilterF}
                ORDER BY ISNULL(ct.TotalGeneral, 0) DESC, f.BusinessEntityID, f.DateOperation DESC";
            
            // Any exception from this query is caught and an empty list returned in its place, so
            // a failure looks the same as a month with no supplier payments; the other list
            // methods let errors propagate.
            try
            {
                return await db.QueryAsync<MovimientoReciente>(sqlPagosProv, new { mes, anio, clienteId });
            }
            catch
            {
                return new List<MovimientoReciente>();
            }
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerGastosPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";

            // S/F and Sistema replace NULLs. The join uses the same Sistema substitution as
            // ClientTotals so unnamed rows keep their total. ORDER BY uses the output aliases
            // Cliente and Fecha, which SQL Server accepts.
            var sqlGastos = $@"
                WITH ClientTotals AS (
                    SELECT ISNULL(BusinessEntityName, 'Sistema') as Proveedor, SUM(ISNULL(NULLIF(Total, 0), SubTotal)) as TotalGeneral
                    FROM vwLBSDocFinancialExpenseList WITH(NOLOCK)
                    WHERE MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @mes 
                      AND YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio {cliFilter}
                    GROUP BY ISNULL(BusinessEntityName, 'Sistema')
                )
                SELECT 
                    ISNULL(doc.DocFolio, 'S/F') as Folio, 
                    ISNULL(doc.BusinessEntityName, 'Sistema') as Cliente,
                    ISNULL(NULLIF(doc.Total, 0), doc.SubTotal) as Monto,
                    ISNULL(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME), GETDATE()) as Fecha,
                    'Gastos' as Estado,
                    'Gasto' as Tipo,
                    ISNULL(ct.TotalGeneral, 0) as MontoTotal
                FROM vwLBSDocFinancialExpenseList doc WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON ISNULL(doc.BusinessEntityName, 'Sistema') = ct.Proveedor
                WHERE MONTH(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME)) = @mes 
                  AND YEAR(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME)) = @anio {cliFilter}
                ORDER BY ISNULL(ct.TotalGeneral, 0) DESC, Cliente, Fecha DESC";
            // Supplier totals are keyed by name, so two suppliers with the same name share one
            // MontoTotal and their rows interleave by date under that name.
            return await db.QueryAsync<MovimientoReciente>(sqlGastos, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerComprasPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string cliFilter = clienteId.HasValue ? " AND BusinessEntityID = @clienteId " : "";

            // Follows the same substitution and grouping rules as the expense list, over supplier
            // invoices.
            var sqlCompras = $@"
                WITH ClientTotals AS (
                    SELECT ISNULL(BusinessEntityName, 'Sistema') as Proveedor, SUM(ISNULL(NULLIF(Total, 0), SubTotal)) as TotalGeneral
                    FROM vwLBSDocSupplierInvoiceList WITH(NOLOCK)
                    WHERE MONTH(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @mes 
                      AND YEAR(TRY_CAST(LTRIM(RTRIM(DateDocument)) AS DATETIME)) = @anio {cliFilter}
                    GROUP BY ISNULL(BusinessEntityName, 'Sistema')
                )
                SELECT 
                    ISNULL(doc.DocFolio, 'S/F') as Folio, 
                    ISNULL(doc.BusinessEntityName, 'Sistema') as Cliente,
                    ISNULL(NULLIF(doc.Total, 0), doc.SubTotal) as Monto,
                    ISNULL(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME), GETDATE()) as Fecha,
                    'Compra' as Estado,
                    'Factura Compra' as Tipo,
                    ISNULL(ct.TotalGeneral, 0) as MontoTotal
                FROM vwLBSDocSupplierInvoiceList doc WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON ISNULL(doc.BusinessEntityName, 'Sistema') = ct.Proveedor
                WHERE MONTH(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME)) = @mes 
                  AND YEAR(TRY_CAST(LTRIM(RTRIM(doc.DateDocument)) AS DATETIME)) = @anio {cliFilter}
                ORDER BY ISNULL(ct.TotalGeneral, 0) DESC, Cliente, Fecha DESC";
            // Rows whose DateDocument text cannot be cast fail the month filter in both parts and
            // never appear; Estado Compra and Tipo Factura Compra are fixed labels.
            return await db.QueryAsync<MovimientoReciente>(sqlCompras, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerXmlIngresosPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            // No client value reaches this query: a positive id blocks every row and any other id,
            // null or 0 or negative, is ignored.
            string cliFilter = clienteId.HasValue && clienteId.Value > 0 ? " AND 1=0 " : "";
            
            // Any positive clienteId returns nothing; null or 0 lists every received XML. Issuers
            // are grouped by RazonSocial, else RFCEmisor, and TipoComprobante is matched on its
            // first letter.
            var sqlXmlIngresos = $@"
                WITH ClientTotals AS (
                    SELECT ISNULL(RazonSocial, RFCEmisor) as ClienteNom, SUM(ISNULL(Total, 0)) as TotalGeneral
                    FROM vwLBSFinanceListaSATXMLRecibidos WITH(NOLOCK)
                    WHERE TipoComprobante LIKE 'I%' 
                      AND MONTH(FechaEmision) = @mes AND YEAR(FechaEmision) = @anio {cliFilter}
                    GROUP BY ISNULL(RazonSocial, RFCEmisor)
                )
                SELECT 
                    ISNULL(v.Serie, '') + ISNULL(v.Folio, '') as Folio,
                    ISNULL(v.RazonSocial, v.RFCEmisor) as Cliente,
                    ISNULL(v.Total, 0) as Monto,
                    CAST(v.FechaEmision as DATE) as Fecha,
                    ISNULL(v.TipoComprobante, 'Ingreso') as Tipo,
                    ISNULL(v.Status, 'Vigente') as Estado,
                    ct.TotalGeneral as MontoTotal
                FROM vwLBSFinanceListaSATXMLRecibidos v WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON ISNULL(v.RazonSocial, v.RFCEmisor) = ct.ClienteNom
                WHERE v.TipoComprobante LIKE 'I%' 
                  AND MONTH(v.FechaEmision) = @mes AND YEAR(v.FechaEmision) = @anio {cliFilter}
                ORDER BY ct.TotalGeneral DESC, v.FechaEmision DESC, v.Total DESC";

            // An issuer whose RazonSocial and RFCEmisor are both NULL has a NULL key the join
            // cannot match, so its documents are left out. Folio joins Serie and Folio with NULL
            // parts as empty text, and Fecha is cast to DATE, dropping the time of day.
            return await db.QueryAsync<MovimientoReciente>(sqlXmlIngresos, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerXmlPagosPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string cliFilter = clienteId.HasValue && clienteId.Value > 0 ? " AND 1=0 " : "";
            
            // Follows the same rules as the income XML list, for types starting with P.
            var sqlXmlPagos = $@"
                WITH ClientTotals AS (
                    SELECT ISNULL(RazonSocial, RFCEmisor) as ClienteNom, SUM(ISNULL(Total, 0)) as TotalGeneral
                    FROM vwLBSFinanceListaSATXMLRecibidos WITH(NOLOCK)
                    WHERE TipoComprobante LIKE 'P%' 
                      AND MONTH(FechaEmision) = @mes AND YEAR(FechaEmision) = @anio {cliFilter}
                    GROUP BY ISNULL(RazonSocial, RFCEmisor)
                )
                SELECT 
                    ISNULL(v.Serie, '') + ISNULL(v.Folio, '') as Folio,
                    ISNULL(v.RazonSocial, v.RFCEmisor) as Cliente,
                    ISNULL(v.Total, 0) as Monto,
                    CAST(v.FechaEmision as DATE) as Fecha,
                    ISNULL(v.TipoComprobante, 'Pago') as Tipo,
                    ISNULL(v.Status, 'Vigente') as Estado,
                    ct.TotalGeneral as MontoTotal
                FROM vwLBSFinanceListaSATXMLRecibidos v WITH(NOLOCK)
                INNER JOIN ClientTotals ct ON ISNULL(v.RazonSocial, v.RFCEmisor) = ct.ClienteNom
                WHERE v.TipoComprobante LIKE 'P%' 
                  AND MONTH(v.FechaEmision) = @mes AND YEAR(v.FechaEmision) = @anio {cliFilter}
                ORDER BY ct.TotalGeneral DESC, v.FechaEmision DESC, v.Total DESC";

            // Ordered by issuer total, then newest issue date, then larger amount; received XML
            // carries no client link here, so this list is company-wide or empty.
            return await db.QueryAsync<MovimientoReciente>(sqlXmlPagos, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPorPagoAsync(int financialOperationId)
        {
            using var db = new SqlConnection(_connectionString);
            // The date column is concatenated into the verbatim string instead of interpolated,
            // with the same allow-listed value.
            string dateCol = await GetValidDateColumnAsync(db);
            
            // MontoTotal here is the amount this payment applied to the invoice, while Monto is
            // the invoice's full Total. Cancelled or deleted invoices are left out even if the
            // payment still references them.
            string sql = @"
                SELECT 
                    doc.Folio,
                    doc.Total as Monto,
                    doc." + dateCol + @" as Fecha,
                    'Factura' as Tipo,
                    dp.Amount as MontoTotal,
                    df.IdContraRecibo as IdContraRecibo
                FROM docDocumentPayment dp WITH(NOLOCK)
                INNER JOIN docDocument doc WITH(NOLOCK) ON dp.DocumentID = doc.DocumentID
                LEFT JOIN (
                    SELECT df.Folio, m.BusinessEntityID, MAX(df.IdContraRecibo) as IdContraRecibo 
                    FROM ECP_DetalleFacturas df WITH(NOLOCK)
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON df.IdContraRecibo = m.IdContraRecibo 
                    GROUP BY df.Folio, m.BusinessEntityID
                ) df ON doc.Folio = df.Folio AND doc.BusinessEntityID = df.BusinessEntityID
                WHERE dp.FinancialOperationID = @financialOperationId
                AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL";

            // A payment that covers several invoices returns one row per invoice. IdContraRecibo
            // is the highest receipt listing the folio for the same client as the invoice.
            return await db.QueryAsync<MovimientoReciente>(sql, new { financialOperationId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerVencidoCRDetalleAsync(int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            // Prefixed with m. because the filter lands inside OverdueDocs, where
            // ECP_ContraRecibos is joined as m.
            string cliFilter = clienteId.HasValue ? " AND m.BusinessEntityID = @clienteId " : "";
            
            // Uses the same folio pick and 30-day rule as SaldoVencidoCR, so for the same client
            // filter its rows add up to that figure.
            var sql = @"
                WITH OverdueDocs AS (
                    SELECT 
                        doc.DocumentID,
                        doc.Folio,
                        doc.BusinessEntityID,
                        doc.Balance as Monto,
                        doc.CreatedOn as FechaFactura,
                        m.IdContraRecibo,
                        m.FechaCR,
                        m.Planta,
                        DATEADD(day, 30, m.FechaCR) as FechaVencimiento,
                        30 as DiasCredito
                    FROM (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d
                    CROSS APPLY (
                        SELECT TOP 1 doc.DocumentID, doc.Folio, doc.BusinessEntityID, doc.Balance, doc.CreatedOn, doc.CancelledOn 
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN doc.Total > 0.01 THEN 1 ELSE 0 END DESC,
                            CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                            doc.DocumentID DESC, 
                            doc.Total DESC
                    ) doc
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                    WHERE doc.Balance > 1.00 
                      AND DATEADD(day, 30, m.FechaCR) < GETDATE() " + cliFilter + @"
                ),
                ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Monto) as TotalGeneral
                    FROM OverdueDocs
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    od.Folio,
                    (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = od.BusinessEntityID) as Cliente,
                    od.Monto,
                    od.FechaCR as Fecha,
                    od.IdContraRecibo,
                    od.FechaVencimiento,
                    od.DiasCredito,
                    od.Planta,
                    od.FechaFactura,
                    (SELECT TOP 1 fo.DocumentNumber 
                     FROM docDocumentPayment dp WITH(NOLOCK)
                     INNER JOIN docFinancialOperation fo WITH(NOLOCK) ON dp.FinancialOperationID = fo.FinancialOperationID
                     WHERE dp.DocumentID = od.DocumentID AND fo.CancelledOn IS NULL
                     ORDER BY fo.DateOperation DESC) as FolioREP,
                    'Vencido' as Estado,
                    'ContraRecibo' as Tipo,
                    ct.TotalGeneral as MontoTotal
                FROM OverdueDocs od
                INNER JOIN ClientTotals ct ON od.BusinessEntityID = ct.BusinessEntityID
                ORDER BY ct.TotalGeneral DESC, od.BusinessEntityID, od.FechaCR DESC, od.IdContraRecibo";

            // FolioREP is the DocumentNumber of the newest uncancelled payment applied to the
            // invoice, NULL when none exists. DiasCredito is always 30. A folio listed on two
            // receipts yields two rows with the same picked balance, and both count in
            // ClientTotals.
            return await db.QueryAsync<MovimientoReciente>(sql, new { clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerVencidoFacturasDetalleAsync(int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string dateCol = await GetValidDateColumnAsync(db);
            // Prefixed with doc. to match the alias of the docDocument scan inside OverdueLoose.
            string cliFilter = clienteId.HasValue ? " AND doc.BusinessEntityID = @clienteId " : "";
            
            // An invoice counts as loose only when no counter-receipt detail row has its folio,
            // for any client. Overdue is measured from the detected date column, but Fecha shows
            // CreatedOn. Rows run oldest first within each client.
            var sql = $@"
                WITH OverdueLoose AS (
                    SELECT 
                        doc.Folio,
                        doc.BusinessEntityID,
                        doc.Balance as Monto,
                        doc.CreatedOn as Fecha,
                        doc.DocumentID
                    FROM docDocument doc WITH(NOLOCK)
                    WHERE doc.DocumentTypeID = 5 
                      AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL
                      AND doc.Balance > 1.00 
                      AND NOT EXISTS (SELECT 1 FROM ECP_DetalleFacturas d WITH(NOLOCK) WHERE d.Folio = doc.Folio)
                      AND DATEADD(day, 30, doc.{dateCol}) < GETDATE() {cliFilter}
                ),
                ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Monto) as TotalGeneral
                    FROM OverdueLoose
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    ol.Folio,
                    (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = ol.BusinessEntityID) as Cliente,
                    ol.Monto,
                    ol.Fecha,
                    'Vencido' as Estado,
                    'Factura' as Tipo,
                    ct.TotalGeneral as MontoTotal
                FROM OverdueLoose ol
                INNER JOIN ClientTotals ct ON ol.BusinessEntityID = ct.BusinessEntityID
                ORDER BY ct.TotalGeneral DESC, ol.BusinessEntityID, ol.Fecha ASC";

            // Balance must exceed 1.00, so an invoice with exactly 1.00 left is neither listed nor
            // counted. The 30 days run from the detected date column and are compared with
            // GETDATE() including its time of day.
            return await db.QueryAsync<MovimientoReciente>(sql, new { clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerVigenteCRDetalleAsync(int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            // Same m. prefix as the overdue detail, for the ECP_ContraRecibos alias inside
            // CurrentDocs.
            string cliFilter = clienteId.HasValue ? " AND m.BusinessEntityID = @clienteId " : "";
            
            // The complement of the overdue detail: FechaCR plus 30 days is today or later.
            var sql = @"
                WITH CurrentDocs AS (
                    SELECT 
                        doc.DocumentID,
                        doc.Folio,
                        doc.BusinessEntityID,
                        doc.Balance as Monto,
                        doc.CreatedOn as FechaFactura,
                        m.IdContraRecibo,
                        m.FechaCR,
                        m.Planta,
                        DATEADD(day, 30, m.FechaCR) as FechaVencimiento,
                        30 as DiasCredito
                    FROM (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d
                    CROSS APPLY (
                        SELECT TOP 1 doc.DocumentID, doc.Folio, doc.BusinessEntityID, doc.Balance, doc.CreatedOn, doc.CancelledOn 
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN doc.Total > 0.01 THEN 1 ELSE 0 END DESC,
                            CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                            doc.DocumentID DESC, 
                            doc.Total DESC
                    ) doc
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                    WHERE doc.Balance > 1.00 
                      AND DATEADD(day, 30, m.FechaCR) >= GETDATE() " + cliFilter + @"
                ),
                ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Monto) as TotalGeneral
                    FROM CurrentDocs
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    od.Folio,
                    (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = od.BusinessEntityID) as Cliente,
                    od.Monto,
                    od.FechaCR as Fecha,
                    od.IdContraRecibo,
                    od.FechaVencimiento,
                    od.DiasCredito,
                    od.Planta,
                    od.FechaFactura,
                    (SELECT TOP 1 fo.DocumentNumber 
                     FROM docDocumentPayment dp WITH(NOLOCK)
                     INNER JOIN docFinancialOperation fo WITH(NOLOCK) ON dp.FinancialOperationID = fo.FinancialOperationID
                     WHERE dp.DocumentID = od.DocumentID AND fo.CancelledOn IS NULL
                     ORDER BY fo.DateOperation DESC) as FolioREP,
                    'Vigente' as Estado,
                    'ContraRecibo' as Tipo,
                    ct.TotalGeneral as MontoTotal
                FROM CurrentDocs od
                INNER JOIN ClientTotals ct ON od.BusinessEntityID = ct.BusinessEntityID
                ORDER BY ct.TotalGeneral DESC, od.BusinessEntityID, od.FechaCR DESC, od.IdContraRecibo";

            // GETDATE() is compared with its time of day, so a receipt moves from this list to the
            // overdue one at the moment FechaCR plus 30 days passes, not at the start of a day.
            // Estado is fixed at Vigente.
            return await db.QueryAsync<MovimientoReciente>(sql, new { clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerTotalCRDetalleAsync(int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            string cliFilter = clienteId.HasValue ? " AND m.BusinessEntityID = @clienteId " : "";
            
            // Estado is set per row with the same 30-day test, so these rows are the overdue and
            // current details together.
            var sql = @"
                WITH TotalDocs AS (
                    SELECT 
                        doc.DocumentID,
                        doc.Folio,
                        doc.BusinessEntityID,
                        doc.Balance as Monto,
                        doc.CreatedOn as FechaFactura,
                        m.IdContraRecibo,
                        m.FechaCR,
                        m.Planta,
                        DATEADD(day, 30, m.FechaCR) as FechaVencimiento,
                        30 as DiasCredito,
                        CASE WHEN DATEADD(day, 30, m.FechaCR) < GETDATE() THEN 'Vencido' ELSE 'Vigente' END as Estado
                    FROM (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d
                    CROSS APPLY (
                        SELECT TOP 1 doc.DocumentID, doc.Folio, doc.BusinessEntityID, doc.Balance, doc.CreatedOn, doc.CancelledOn 
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN doc.Total > 0.01 THEN 1 ELSE 0 END DESC,
                            CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                            doc.DocumentID DESC, 
                            doc.Total DESC
                    ) doc
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                    WHERE doc.Balance > 1.00 " + cliFilter + @"
                ),
                ClientTotals AS (
                    SELECT BusinessEntityID, SUM(Monto) as TotalGeneral
                    FROM TotalDocs
                    GROUP BY BusinessEntityID
                )
                SELECT 
                    od.Folio,
                    (SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE BusinessEntityID = od.BusinessEntityID) as Cliente,
                    od.Monto,
                    od.FechaCR as Fecha,
                    od.IdContraRecibo,
                    od.FechaVencimiento,
                    od.DiasCredito,
                    od.Planta,
                    od.FechaFactura,
                    (SELECT TOP 1 fo.DocumentNumber 
                     FROM docDocumentPayment dp WITH(NOLOCK)
                     INNER JOIN docFinancialOperation fo WITH(NOLOCK) ON dp.FinancialOperationID = fo.FinancialOperationID
                     WHERE dp.DocumentID = od.DocumentID AND fo.CancelledOn IS NULL
                     ORDER BY fo.DateOperation DESC) as FolioREP,
                    od.Estado,
                    'ContraRecibo' as Tipo,
                    ct.TotalGeneral as MontoTotal
                FROM TotalDocs od
                INNER JOIN ClientTotals ct ON od.BusinessEntityID = ct.BusinessEntityID
                ORDER BY ct.TotalGeneral DESC, od.BusinessEntityID, od.FechaCR DESC, od.IdContraRecibo";

            // Rows of both states share one ClientTotals per client, so MontoTotal is the client's
            // whole counter-receipt balance, and its overdue and current rows interleave by
            // FechaCR.
            return await db.QueryAsync<MovimientoReciente>(sql, new { clienteId });
        }

        /// <summary>
        /// clienteId is required here, unlike the nullable filters elsewhere, and every figure is
        /// limited to that client.
        /// </summary>
        public async Task<DashboardClienteMetrics> ObtenerMetricasClienteAsync(int clienteId, int mes, int anio)
        {
            using var db = new SqlConnection(_connectionString);
            // Created up front so every figure stays at its default when the query row gives
            // nothing.
            var metrics = new DashboardClienteMetrics();

            // The detected column filters only FacturadoMes; the other three figures ignore mes
            // and anio.
            string dateCol = await GetValidDateColumnAsync(db);
            // SaldoPendiente takes every document of the client with a balance above 1.00, of any
            // DocumentTypeID and with or without a counter-receipt.
            var sql = $@"
                SELECT 
                    ISNULL((SELECT SUM(Total) FROM docDocument WITH(NOLOCK) WHERE DocumentTypeID=5 AND BusinessEntityID=@clienteId AND CancelledOn IS NULL AND DeletedOn IS NULL AND MONTH({dateCol}) = @mes AND YEAR({dateCol}) = @anio), 0) as FacturadoMes,
                    ISNULL((SELECT SUM(Balance) FROM docDocument WITH(NOLOCK) WHERE BusinessEntityID=@clienteId AND CancelledOn IS NULL AND DeletedOn IS NULL AND Balance > 1.00), 0) as SaldoPendiente,
                    ISNULL((SELECT COUNT(DISTINCT m.IdContraRecibo) 
                      FROM ECP_ContraRecibos m WITH(NOLOCK) 
                      INNER JOIN (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d ON m.IdContraRecibo = d.IdContraRecibo
                      CROSS APPLY (
                          SELECT TOP 1 doc.Balance, doc.CancelledOn 
                          FROM docDocument doc WITH(NOLOCK) 
                          LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                          WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                          ORDER BY 
                              CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                              doc.Total DESC, 
                              doc.DocumentID DESC
                      ) doc
                      WHERE m.BusinessEntityID = @clienteId AND doc.Balance > 1.00), 0) as ContraRecibosPendientes,
                    ISNULL((SELECT SUM(doc.Balance) 
                      FROM (SELECT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK) GROUP BY Folio, IdContraRecibo) d
                      CROSS APPLY (
                          SELECT TOP 1 doc.Balance, doc.CancelledOn 
                          FROM docDocument doc WITH(NOLOCK) 
                          LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                          WHERE doc.Folio = d.Folio AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL AND doc.DocumentTypeID = 5
                          ORDER BY 
                              CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                              doc.Total DESC, 
                              doc.DocumentID DESC
                      ) doc
                      INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                      WHERE m.BusinessEntityID = @clienteId AND doc.Balance > 1.00 AND DATEADD(day, 30, m.FechaCR) < GETDATE()), 0) as TotalVencido
            ";
            
            // The SELECT has no FROM and always returns one row, and ISNULL already turns empty
            // sums into 0.
            var result = await db.QueryFirstOrDefaultAsync<dynamic>(sql, new { clienteId, mes, anio });
            
            // The dynamic row holds the SQL values; ?? keeps a NULL from reaching each explicit
            // cast, and the casts expect the decimal sums and int count SQL Server returns here.
            if (result != null)
            {
                metrics.FacturadoMes = (decimal)(result.FacturadoMes ?? 0m);
                metrics.SaldoPendiente = (decimal)(result.SaldoPendiente ?? 0m);
                // ContraRecibosPendientes counts distinct receipts of the client with at least one
                // folio whose picked invoice still has more than 1.00 left.
                metrics.ContraRecibosPendientes = (int)(result.ContraRecibosPendientes ?? 0);
                // TotalVencido picks each folio's invoice with the UUID-first ranking, not the
                // Total-first one of SaldoVencidoCR, so the two figures can differ for the same
                // client.
                metrics.TotalVencido = (decimal)(result.TotalVencido ?? 0m);
            }

            // Recientes y Avisos
            metrics.MovimientosRecientes = (await ObtenerFacturasClienteAsync(clienteId, mes, anio)).ToList();
            // These are the global active notices; nothing here narrows them by client.
            metrics.Avisos = (await ObtenerAvisosActivosAsync()).ToList();

            // MovimientosRecientes uses the same mes and anio, so 0 for both returns every invoice
            // of the client. The two helper calls each open a connection of their own.
            return metrics;
        }

        /// <summary>
        /// On a database without CatAvisos the table is created first, so the first read returns an
        /// empty list instead of failing.
        /// </summary>
        public async Task<IEnumerable<Aviso>> ObtenerAvisosActivosAsync()
        {
            using var db = new SqlConnection(_connectionString);
            // Creates CatAvisos on first use. The IF NOT EXISTS check lets every call run this
            // without error.
            await VerificarTablaAvisos(db);
            // Higher Prioridad comes first, and within a priority the newest publication comes
            // first.
            return await db.QueryAsync<Aviso>("SELECT * FROM CatAvisos WHERE Activo = 1 ORDER BY Prioridad DESC, FechaPublicacion DESC");
        }

        public async Task<IEnumerable<Aviso>> ObtenerTodosLosAvisosAsync()
        {
            using var db = new SqlConnection(_connectionString);
            // Inactive notices are included, and the order ignores Prioridad: newest publication
            // first.
            await VerificarTablaAvisos(db);
            return await db.QueryAsync<Aviso>("SELECT * FROM CatAvisos ORDER BY FechaPublicacion DESC");
        }

        public async Task<int> GuardarAvisoAsync(Aviso aviso)
        {
            using var db = new SqlConnection(_connectionString);
            await VerificarTablaAvisos(db);
            // An Id above 0 is treated as existing; 0 or a negative Id inserts. The update leaves
            // FechaPublicacion untouched, so an edited notice keeps its original date and its
            // place in the order.
            if (aviso.Id > 0)
            {
                // Dapper binds the parameters from aviso's properties. An Id with no matching row
                // updates nothing, yet the same Id is still returned, so the result does not show
                // the miss.
                await db.ExecuteAsync("UPDATE CatAvisos SET Titulo=@Titulo, Contenido=@Contenido, Activo=@Activo, Prioridad=@Prioridad WHERE Id=@Id", aviso);
                return aviso.Id;
            }
            else
            {
                // SCOPE_IDENTITY returns the Id created by this insert in this batch.
                // FechaPublicacion takes its GETDATE default.
                return await db.QuerySingleAsync<int>("INSERT INTO CatAvisos (Titulo, Contenido, Activo, Prioridad) VALUES (@Titulo, @Contenido, @Activo, @Prioridad); SELECT CAST(SCOPE_IDENTITY() as int);", aviso);
            }
        }

        public async Task<bool> EliminarAvisoAsync(int id)
        {
            using var db = new SqlConnection(_connectionString);
            // Removes the row outright, whereas saving with Activo false through GuardarAvisoAsync
            // keeps the notice but hides it from ObtenerAvisosActivosAsync.
            var result = await db.ExecuteAsync("DELETE FROM CatAvisos WHERE Id=@id", new { id });
            // True only when a row was removed; an Id with no row gives false.
            return result > 0;
        }

        /// <summary>
        /// The existence test looks in sys.tables by name only, so a CatAvisos table in any schema
        /// counts as present.
        /// </summary>
        private async Task VerificarTablaAvisos(SqlConnection db)
        {
            // Defaults apply only to columns an INSERT omits. GuardarAvisoAsync always supplies
            // Activo and Prioridad, so only FechaPublicacion uses its default.
            await db.ExecuteAsync(@"
                IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'CatAvisos')
                CREATE TABLE CatAvisos (
                    Id INT IDENTITY(1,1) PRIMARY KEY,
                    Titulo NVARCHAR(200) NOT NULL,
                    Contenido NVARCHAR(MAX) NOT NULL,
                    FechaPublicacion DATETIME DEFAULT GETDATE(),
                    Activo BIT DEFAULT 1,
                    Prioridad INT DEFAULT 0
                )");
        }

        /// <summary>
        /// Returns the first date-typed column of docDocument, in column order, whose name does not
        /// contain "Cancel". It falls back to CreatedOn when no such column exists.
        /// </summary>
        private async Task<string> GetValidDateColumnAsync(SqlConnection db)
        {
            // Tipos de fecha: date, datetime2, datetimeoffset, smalldatetime, datetime
            var col = await db.QueryFirstOrDefaultAsync<string>("SELECT TOP 1 name FROM sys.columns WHERE object_id = OBJECT_ID('docDocument') AND system_type_id IN (40, 42, 43, 58, 61) AND name NOT LIKE '%Cancel%' ORDER BY column_id") ?? "CreatedOn";

            // Every caller splices the result straight into SQL text, so only names in this set
            // are returned and anything else becomes CreatedOn. Matching ignores case; the
            // spelling returned is the one from sys.columns.
            var safeCols = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "CreatedOn", "DateDocument", "FechaEmision", "Fecha", "Timestamp" };
            // Only the first qualifying column is checked: if it is, say, a column named
            // UpdatedOn, the result is CreatedOn even when an allowed column such as DateDocument
            // comes later. The lookup runs anew on every call, one extra round trip per method
            // that needs it.
            return safeCols.Contains(col) ? col : "CreatedOn";
        }
    }
}
