/*
 * The payment's invoices scoped to one customer, as IDashboardRepository asks and the newer copy
 * (DashboardRepository.cs, out of the build: its SQL templates are not in the source) answers:
 * the query of ObtenerFacturasPorPagoAsync(int) with the customer as a parameter.
 */
using Dapper;
using EnlaceComercialPro.Models;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Repositories
{
    public partial class DashboardRepository
    {
        public async Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPorPagoAsync(int financialOperationId, int? clienteId)
        {
            if (clienteId == null) return await ObtenerFacturasPorPagoAsync(financialOperationId);

            using var db = new SqlConnection(_connectionString);
            string dateCol = await GetValidDateColumnAsync(db);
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
                AND doc.BusinessEntityID = @clienteId
                AND doc.CancelledOn IS NULL AND doc.DeletedOn IS NULL";

            return await db.QueryAsync<MovimientoReciente>(sql, new { financialOperationId, clienteId });
        }
    }
}
