/*
 * Runs read-only SQL Server queries through Dapper over a caller-supplied open connection for the
 * product stock-movement (Kardex) reports. Product and depot lookups feed the filters. The
 * movement, balance and analysis queries share one CTE, built from CTE_BASE, that joins each
 * movement to its document, product, module, document item and optional depot. Every date-window
 * method measures its range in whole days back from the server's current date. Nothing is cached
 * or shared between calls beyond constants.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    /// <summary>Datos para reportes de Kardex. Documentos cancelados o eliminados se excluyen.</summary>
    public static class KardexReportesDatos
    {
        /// <summary>
        /// Command timeout in seconds, applied to the heavier Kardex scans.
        /// </summary>
        public const int TIMEOUT_PESADO = 60;
        /// <summary>
        /// Keeps only movements whose document is neither cancelled nor deleted (0 or NULL counts
        /// as not set), whose item is not deleted and whose product has a name and a type other
        /// than 4. The depot join is LEFT so rows without a depot survive with a NULL DepotName.
        /// </summary>
        private const string CTE_BASE = @"(SELECT k.ProductID, k.DocumentID, k.StockTransactionID, d.Folio, k.Quantity, k.DepotID, dp.DepotName, k.DateTransaction,
                       m.ModuleName, di.Unit, p.Unit AS BaseUnit, di.Quantity AS QuantityDoc
                FROM dbo.orgProductKardex k
                INNER JOIN dbo.docDocument d ON d.DocumentID = k.DocumentID
                INNER JOIN dbo.orgProduct p ON p.ProductID = k.ProductID
                LEFT JOIN dbo.orgDepot dp ON dp.DepotID = k.DepotID
                INNER JOIN dbo.engModule m ON m.ModuleID = d.ModuleID
                INNER JOIN dbo.docDocumentItem di ON di.DocumentItemID = k.DocumentItemID
                WHERE p.ProductName <> '' AND (d.CancelledBy = 0 OR d.CancelledBy IS NULL) AND (d.DeletedBy = 0 OR d.DeletedBy IS NULL)
                  AND p.ProductTypeID <> 4 AND di.DeletedOn IS NULL)";

        public static async Task<List<ProductoLookupDto>> BuscarProductosAsync(SqlConnection db, string q, int max)
        {
            const string sql = @"
SELECT TOP (@max) p.ProductID, p.ProductKey, p.ProductName
FROM dbo.orgProduct p
WHERE ISNULL(p.ProductTypeID, 0) <> 4
  AND (@q = '' OR p.ProductName LIKE '%' + @q + '%' OR ISNULL(p.ProductKey,'') LIKE '%' + @q + '%')
ORDER BY p.ProductName;";
            // A null q becomes an empty string, which the SQL treats as no filter, so the first
            // max products by name come back. Otherwise q matches anywhere in the name or key.
            var r = await db.QueryAsync<ProductoLookupDto>(sql, new { max, q = q ?? "", qp = "%" + q + "%" });
            return r.ToList();
        }

        public static async Task<List<AlmacenLookupDto>> AlmacenesAsync(SqlConnection db)
        {
            // Sorting IsWarehouse descending lists warehouses before other depots.
            const string sql = @"SELECT DepotID, DepotName FROM dbo.orgDepot ORDER BY IsWarehouse DESC, DepotName;";
            var r = await db.QueryAsync<AlmacenLookupDto>(sql);
            return r.ToList();
        }

        public static async Task<List<KardexMovimientoDto>> MovimientosAsync(SqlConnection db, long productoId, DateTime desde,
            DateTime? hastaExcl, long? depotId, int max)
        {
            const string cte = "WITH CBIN AS " + CTE_BASE;
            // desde is inclusive and hastaExcl exclusive. Rows run newest first, with Folio and
            // then StockTransactionID breaking ties. TOP therefore drops the oldest rows when more
            // than max match.
            const string sql = cte + @"
SELECT TOP (@max) x.ProductID, x.DocumentID, x.StockTransactionID, x.Folio, x.Quantity, x.DepotID, x.DepotName, x.DateTransaction, x.ModuleName, x.Unit, x.BaseUnit, x.QuantityDoc
FROM CBIN x
WHERE x.ProductID = @productoId
  AND x.DateTransaction >= @desde
  AND (@hastaExcl IS NULL OR x.DateTransaction < @hastaExcl)
  AND (@depotId IS NULL OR ISNULL(x.DepotID, 0) = @depotId)
ORDER BY x.DateTransaction DESC, x.Folio DESC, x.StockTransactionID DESC;";
            var r = await db.QueryAsync<KardexMovimientoDto>(sql, new { productoId, desde, hastaExcl, depotId, max }, commandTimeout: TIMEOUT_PESADO);
            return r.ToList();
        }

        /// <summary>Existencia en unidad base a corte (excl.), calculado desde kardex. Si hastaExcl es null, suma todo.</summary>
        public static async Task<decimal> SaldoHastaAsync(SqlConnection db, long productoId, DateTime? hastaExcl, long? depotId)
        {
            const string sql = "WITH CBIN AS " + CTE_BASE + @"
SELECT SUM(k.Quantity) FROM CBIN k
WHERE k.ProductID = @productoId
  AND (@hastaExcl IS NULL OR k.DateTransaction < @hastaExcl)
  AND (@depotId IS NULL OR ISNULL(k.DepotID, 0) = @depotId);";
            // SUM yields NULL when no row matches, and the null-coalesce turns that into 0.
            return await db.ExecuteScalarAsync<decimal?>(sql, new { productoId, hastaExcl, depotId }, commandTimeout: TIMEOUT_PESADO) ?? 0;
        }

        public static async Task<List<KardexFilaAnalisis>> FilasAnalisisAsync(SqlConnection db, long productoId, int dias, long? depotId)
        {
            const string cte = "WITH CBIN AS " + CTE_BASE;
            const string sql = cte + @"
SELECT k.ProductID, k.DocumentID, k.StockTransactionID, k.Folio, k.Quantity, k.DepotID, k.DepotName, k.DateTransaction, k.ModuleName, k.Unit, k.BaseUnit, k.QuantityDoc
FROM CBIN k
WHERE k.ProductID = @productoId
  AND k.DateTransaction >= DATEADD(day, -@dias, CONVERT(date, GETDATE()))
  AND k.DateTransaction < DATEADD(day, 1, CONVERT(date, GETDATE()))
  AND (@depotId IS NULL OR ISNULL(k.DepotID, 0) = @depotId)
ORDER BY k.DateTransaction, k.StockTransactionID;";
            var r = await db.QueryAsync<KardexFilaAnalisis>(sql, new { productoId, depotId, dias }, commandTimeout: TIMEOUT_PESADO);
            return r.ToList();
        }

        public static async Task<decimal> PeriodoSumaAsync(SqlConnection db, long productoId, int dias, bool soloEntradas, long? depotId)
        {
            // op is only ever ">" or "<", so no caller text reaches the concatenated SQL. Zero
            // quantities are excluded either way. Entries sum positive quantities, and exits sum
            // negatives, which yields a result of zero or less.
            string op = soloEntradas ? ">" : "<";
            // Reads through CTE_BASE like the other queries. It uses the same day
            // window as FilasAnalisisAsync.
            string sql = "WITH CBIN AS " + CTE_BASE + @"
SELECT SUM(k.Quantity) FROM CBIN k
WHERE k.ProductID = @productoId
  AND k.DateTransaction >= DATEADD(day, -@dias, CONVERT(date, GETDATE()))
  AND k.DateTransaction < DATEADD(day, 1, CONVERT(date, GETDATE()))
  AND k.Quantity " + op + @" 0
  AND (@depotId IS NULL OR ISNULL(k.DepotID, 0) = @depotId);";
            return await db.ExecuteScalarAsync<decimal?>(sql, new { productoId, dias, depotId }, commandTimeout: TIMEOUT_PESADO) ?? 0;
        }

        public static async Task<List<TopClienteProductoDto>> TopClientesProductoAsync(SqlConnection db, long productoId, int dias, int top)
        {
            // Treats negative quantities as sales and totals their absolute values per customer
            // name, ranking the largest first. The window is taken from the document date rather
            // than the movement date. Rows with EntityID 0 or below are skipped. Customers sharing
            // one name are merged by the GROUP BY.
            const string sql = @"
SELECT TOP (@top) e.EntityName AS NombreCliente, SUM(ABS(k.Quantity)) AS Cantidad
FROM dbo.orgProductKardex k
INNER JOIN dbo.docDocument d ON d.DocumentID = k.DocumentID
INNER JOIN dbo.orgProduct p ON p.ProductID = k.ProductID
INNER JOIN dbo.docDocumentItem di ON di.DocumentItemID = k.DocumentItemID
INNER JOIN dbo.orgEntity e ON e.EntityID = d.PrimaryEntityID
WHERE k.ProductID = @productoId
  AND p.ProductName <> '' AND (d.CancelledBy = 0 OR d.CancelledBy IS NULL) AND (d.DeletedBy = 0 OR d.DeletedBy IS NULL)
  AND p.ProductTypeID <> 4 AND di.DeletedOn IS NULL
  AND k.Quantity < 0
  AND d.DateDocument >= DATEADD(day, -@dias, CONVERT(date, GETDATE()))
  AND d.DateDocument < DATEADD(day, 1, CONVERT(date, GETDATE()))
  AND e.EntityID > 0
GROUP BY e.EntityName
ORDER BY SUM(ABS(k.Quantity)) DESC;";
            var r = await db.QueryAsync<TopClienteProductoDto>(sql, new { productoId, dias, top }, commandTimeout: TIMEOUT_PESADO);
            return r.ToList();
        }
    }
}
