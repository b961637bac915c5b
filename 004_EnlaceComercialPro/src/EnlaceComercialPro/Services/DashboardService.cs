/*
 * Reads dashboard and customer figures from SQL Server with Dapper and returns them as dynamic
 * rows or lists of rows. Each method opens its own connection from the accessor's connection
 * string and disposes it when the method ends, so the accessor is the only state they share. Two
 * of the methods first look up a date column of docDocument in sys.columns and splice it,
 * bracket-quoted, into their query text. Every read of docDocument keeps only uncancelled rows of
 * DocumentTypeID 5.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Services
{
    public class DashboardService : IDashboardService
    {
        private readonly IConnectionStringAccessor _connectionStringAccessor;
        /// <summary>
        /// The accessor is called again on every read of this property, and each method reads it
        /// once to build its connection.
        /// </summary>
        private string _conexionSql => _connectionStringAccessor.GetConexionZALSAZO();

        public DashboardService(IConfiguration config, IConnectionStringAccessor connectionStringAccessor)
        {
            _connectionStringAccessor = connectionStringAccessor;
        }

        /// <summary>
        /// Returns one row with current-month sales, previous-month sales, open balance and balance
        /// older than 30 days.
        /// </summary>
        public async Task<object> ObtenerDashboardInteligenteAsync()
        {
            // Dapper opens the closed connection on each query, so the column lookup and the main
            // query run on the same connection.
            using var db = new SqlConnection(_conexionSql);
            
            // Detección inteligente de columna de fecha
            string dateCol = await db.QueryFirstOrDefaultAsync<string>(@"
                SELECT TOP 1 name FROM sys.columns 
                WHERE object_id = OBJECT_ID('docDocument') 
                AND system_type_id IN (40, 42, 43, 58, 61) 
                AND name NOT LIKE '%Cancel%'
                ORDER BY column_id") ?? "CreatedOn";
            // The name is wrapped in brackets after doubling any closing bracket, so a name like
            // Fe]cha becomes [Fe]]cha] and stays one identifier when spliced into the SQL. If no
            // column matches, CreatedOn is used.
            dateCol = "[" + dateCol.Replace("]", "]]") + "]";

            // Months are matched on both MONTH and YEAR, so a date in the same month of another
            // year is not counted. The previous month comes from DATEADD, so in January it
            // compares against December of the prior year. Balances of 1.00 or less are left out
            // of both balance totals, and the overdue total only keeps documents dated more than
            // 30 days before now.
            string query = $@"
                DECLARE @MesActual DECIMAL(18,2) = (SELECT SUM(Total) FROM docDocument WHERE DocumentTypeID=5 AND CancelledOn IS NULL AND MONTH({dateCol}) = MONTH(GETDATE()) AND YEAR({dateCol}) = YEAR(GETDATE()));
                DECLARE @MesAnterior DECIMAL(18,2) = (SELECT SUM(Total) FROM docDocument WHERE DocumentTypeID=5 AND CancelledOn IS NULL AND MONTH({dateCol}) = MONTH(DATEADD(month, -1, GETDATE())) AND YEAR({dateCol}) = YEAR(DATEADD(month, -1, GETDATE())));
                DECLARE @Pendiente DECIMAL(18,2) = (SELECT SUM(Balance) FROM docDocument WHERE DocumentTypeID=5 AND CancelledOn IS NULL AND Balance > 1.00);
                DECLARE @Vencido DECIMAL(18,2) = (SELECT SUM(Balance) FROM docDocument WHERE DocumentTypeID=5 AND CancelledOn IS NULL AND Balance > 1.00 AND {dateCol} < DATEADD(day, -30, GETDATE()));

                SELECT 
                    ISNULL(@MesActual, 0) as VentasMesActual,
                    ISNULL(@MesAnterior, 0) as VentasMesAnterior,
                    ISNULL(@Pendiente, 0) as SaldoTotal,
                    ISNULL(@Vencido, 0) as SaldoVencido
            ";

            // The final SELECT always yields exactly one row, and ISNULL turns sums over no rows
            // into 0.
            return await db.QueryFirstOrDefaultAsync<object>(query);
        }

        /// <summary>
        /// Each balance is rounded to 2 decimals before summing. Rows are grouped by OfficialName,
        /// so different entities with the same name are added together.
        /// </summary>
        public async Task<IEnumerable<object>> ObtenerTopDeudoresAsync()
        {
            using var db = new SqlConnection(_conexionSql);
            string query = @"
                SELECT TOP 5 
                    c.OfficialName as cliente, 
                    SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)) as deuda 
                FROM docDocument doc WITH(NOLOCK) 
                INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON doc.BusinessEntityID = c.BusinessEntityID 
                WHERE doc.CancelledOn IS NULL AND doc.Balance > 1.00 AND doc.DocumentTypeID = 5 
                GROUP BY c.OfficialName 
                ORDER BY deuda DESC";
            return await db.QueryAsync<object>(query);
        }
        /// <summary>
        /// The top 5 customers are ranked by the invoice totals listed on contra-receipts dated in
        /// the current month and year.
        /// </summary>
        public async Task<IEnumerable<object>> ObtenerTopClientesAsync()
        {
            using var db = new SqlConnection(_conexionSql);
            // CROSS APPLY takes one document per detail folio, so detail rows whose folio has no
            // uncancelled document drop out. A folio listed twice adds its total twice.
            string query = @"
                SELECT TOP 5 
                    c.OfficialName as cliente, 
                    SUM(ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2)) as totalVendido
                FROM ECP_ContraRecibos m
                INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON m.BusinessEntityID = c.BusinessEntityID
                INNER JOIN ECP_DetalleFacturas d ON m.IdContraRecibo = d.IdContraRecibo
                CROSS APPLY (
                    SELECT TOP 1 doc.Total, doc.CancelledOn 
                    FROM docDocument doc WITH(NOLOCK) 
                    WHERE doc.Folio = d.Folio
                      AND doc.CancelledOn IS NULL 
                      AND doc.DocumentTypeID = 5
                ) doc
                WHERE MONTH(m.FechaCR) = MONTH(GETDATE()) AND YEAR(m.FechaCR) = YEAR(GETDATE())
                GROUP BY c.OfficialName
                ORDER BY totalVendido DESC";
            return await db.QueryAsync<object>(query);
        }

        /// <summary>
        /// The month total and the open balance both come from one pass over the customer's
        /// documents. The CASE adds only current-month totals, while the balance covers every date.
        /// </summary>
        public async Task<object> ObtenerEstadisticasClienteAsync(int clienteId)
        {
            using var db = new SqlConnection(_conexionSql);

            // Detección inteligente de columna de fecha
            string dateCol = await db.QueryFirstOrDefaultAsync<string>(@"
                SELECT TOP 1 name FROM sys.columns 
                WHERE object_id = OBJECT_ID('docDocument') 
                AND system_type_id IN (40, 42, 43, 58, 61) 
                AND name NOT LIKE '%Cancel%'
                ORDER BY column_id") ?? "CreatedOn";
            dateCol = "[" + dateCol.Replace("]", "]]") + "]";

            string query = $@"
                SELECT 
                    ISNULL(SUM(CASE WHEN MONTH({dateCol}) = MONTH(GETDATE()) AND YEAR({dateCol}) = YEAR(GETDATE()) THEN ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) ELSE 0 END), 0) as FacturadoMesConstante,
                    ISNULL(SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)), 0) as SaldoPendienteTotal
                FROM docDocument doc WITH(NOLOCK)
                WHERE doc.CancelledOn IS NULL 
                  AND doc.BusinessEntityID = @clienteId
                  AND doc.DocumentTypeID = 5 -- Solo facturas
            ";

            // clienteId is sent as the @clienteId parameter, not spliced into the text.
            return await db.QueryFirstOrDefaultAsync<object>(query, new { clienteId });
        }

        /// <summary>
        /// Splits open balances above 1.00 into two totals. In review covers invoices on a
        /// contra-receipt that has at least one row in ECP_PagosRecibidos. Pending covers invoices
        /// on no contra-receipt, or on one with no payment rows.
        /// </summary>
        public async Task<object> ObtenerTotalesHistoricosAsync()
        {
            using var db = new SqlConnection(_conexionSql);

            // For each detail folio, the document is chosen by preferring Total above 0.01, then
            // the highest DocumentID. In the pending part, OUTER APPLY keeps invoices with no
            // detail row, and their null IdContraRecibo marks them as loose invoices.
            string query = @"
                -- 1. Total En Revisión: CRs con saldo > 1.00 que tienen pagos subidos
                DECLARE @Revision DECIMAL(18,2) = ISNULL((
                    SELECT SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2))
                    FROM ECP_DetalleFacturas d WITH(NOLOCK)
                    CROSS APPLY (
                        SELECT TOP 1 doc.Balance, doc.CancelledOn FROM docDocument doc WITH(NOLOCK)
                        WHERE doc.Folio = d.Folio
                          AND doc.CancelledOn IS NULL 
                          AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN doc.Total > 0.01 THEN 1 ELSE 0 END DESC,
                            doc.DocumentID DESC, 
                            doc.Total DESC
                    ) doc
                    INNER JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                    WHERE doc.Balance > 1.00 
                      AND (SELECT COUNT(1) FROM ECP_PagosRecibidos p WITH(NOLOCK) WHERE p.IdContraRecibo = m.IdContraRecibo) > 0
                ), 0);

                -- 2. Total Pendiente: CRs con saldo > 1.00 SIN pagos subidos + Facturas sueltas
                DECLARE @Pendiente DECIMAL(18,2) = ISNULL((
                    SELECT SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2))
                    FROM docDocument doc WITH(NOLOCK)
                    OUTER APPLY (
                        SELECT TOP 1 d.IdContraRecibo FROM ECP_DetalleFacturas d WITH(NOLOCK) 
                        WHERE d.Folio = doc.Folio
                    ) d
                    LEFT JOIN ECP_ContraRecibos m WITH(NOLOCK) ON d.IdContraRecibo = m.IdContraRecibo
                    WHERE doc.CancelledOn IS NULL 
                      AND doc.Balance > 1.00 
                      AND doc.DocumentTypeID = 5
                      AND (
                           m.IdContraRecibo IS NULL -- Facturas Sueltas
                           OR 
                           (SELECT COUNT(1) FROM ECP_PagosRecibidos p WITH(NOLOCK) WHERE p.IdContraRecibo = m.IdContraRecibo) = 0 -- CRs sin pago subido
                      )
                ), 0);

                SELECT 
                    @Revision as TotalRevision,
                    @Pendiente as TotalPendiente
            ";

            return await db.QueryFirstOrDefaultAsync<object>(query);
        }
    }
}
