/*
 * Runs read and write queries for orders against SQL Server through Dapper, returning mostly
 * dynamic rows: plants, a client's purchase history, the product catalog, a per-client
 * phrase-to-product dictionary, and prices resolved for a client. Each method opens its own
 * SqlConnection and disposes it when it returns, so no connection or transaction is shared between
 * calls. The connection string is fetched from the accessor on every call rather than cached.
 */
using Dapper;
using EnlaceComercialPro.Models;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services
{
    public class PedidosService : IPedidosService
    {
        private readonly IConnectionStringAccessor _connectionStringAccessor;

        // _connectionString derivado del accessor — un solo source of truth.
        private string _connectionString => _connectionStringAccessor.GetConexionIBC();

        public PedidosService(IConfiguration configuration, IConnectionStringAccessor connectionStringAccessor)
        {
            _connectionStringAccessor = connectionStringAccessor;
        }

        public async Task<IEnumerable<dynamic>> GetTodasLasPlantasAsync()
        {
            using var db = new SqlConnection(_connectionString);
            string sql = "SELECT IdClienteLorlerel AS IdCliente, NombrePlanta FROM ECP_CatPlantas";
            return await db.QueryAsync<dynamic>(sql);
        }

        /// <summary>
        /// Returns up to 50 products the client has bought, ranked by how many non-deleted line
        /// items on non-cancelled documents reference them, with ties broken by latest purchase
        /// date. UltimoPrecio is MAX(UnitPrice), the highest price seen, not necessarily the latest
        /// one.
        /// </summary>
        public async Task<IEnumerable<dynamic>> GetHistorialProductosAsync(int clienteId)
        {
            using var db = new SqlConnection(_connectionString);
            string sql = @"
                SELECT TOP 50
                    p.ProductID AS Id,
                    p.ProductKey AS Codigo,
                    p.ProductName AS Descripcion,
                    COUNT(d.ProductID) AS Frecuencia,
                    MAX(d.UnitPrice) AS UltimoPrecio,
                    MAX(doc.DateDocument) AS UltimaCompra
                FROM docDocument doc WITH(NOLOCK)
                INNER JOIN docDocumentItem d WITH(NOLOCK) ON doc.DocumentID = d.DocumentID
                INNER JOIN orgProduct p WITH(NOLOCK) ON d.ProductID = p.ProductID
                WHERE doc.BusinessEntityID = @clienteId
                  AND doc.CancelledOn IS NULL
                  AND d.DeletedOn IS NULL
                  AND p.DeletedOn IS NULL
                  AND d.ProductID IS NOT NULL
                GROUP BY p.ProductID, p.ProductKey, p.ProductName
                ORDER BY Frecuencia DESC, UltimaCompra DESC";
            return await db.QueryAsync<dynamic>(sql, new { clienteId });
        }

        // --- INTELIGENCIA DE PEDIDOS ---

        public async Task<IEnumerable<dynamic>> GetCatalogoCompletoAsync()
        {
            using var db = new SqlConnection(_connectionString);
            // Codigo falls back to the ProductID text when ProductKey is NULL or empty, e.g.
            // ProductKey '' with ProductID 42 gives '42'. Null prices, tax fields and SAT keys get
            // fixed defaults so callers never see NULL in these columns.
            string sql = @"SELECT
                            ProductID AS Id,
                            LTRIM(RTRIM(ISNULL(NULLIF(ProductKey, ''), CAST(ProductID AS VARCHAR(50))))) AS Codigo,
                            LTRIM(RTRIM(ISNULL(ProductName, 'Sin Nombre'))) AS Descripcion,
                            ISNULL(PriceList, 0) AS Precio,
                            ISNULL(TaxPerc, 0.16) AS TaxPerc,
                            ISNULL(TaxTypeID, 14) AS TaxTypeID,
                            ISNULL(ClaveProdServ, '') AS ClaveProdServ,
                            ISNULL(ClaveUnidad, '') AS ClaveUnidad,
                            ISNULL(Unit, '') AS Unidad
                        FROM orgProduct WITH(NOLOCK)
                        WHERE DeletedOn IS NULL
                        ORDER BY ProductName";
            return await db.QueryAsync<dynamic>(sql);
        }

        public async Task<IEnumerable<dynamic>> GetDiccionarioAsync(int clienteId)
        {
            using var db = new SqlConnection(_connectionString);
            // Rows with a NULL ProductID are skipped, so only phrases already linked to a product
            // are returned.
            string sql = "SELECT FraseWhatsApp, ProductID FROM ECP_DiccionarioPedidos WHERE ClienteId = @clienteId AND ProductID IS NOT NULL";
            return await db.QueryAsync<dynamic>(sql, new { clienteId });
        }
        public async Task AprenderProductoAsync(DiccionarioAprendizaje data)
        {
            using var db = new SqlConnection(_connectionString);
            // Upserts keyed by client plus phrase: an existing phrase has its product replaced,
            // otherwise a new row is inserted. Dapper binds ClienteId, FraseWhatsApp and ProductID
            // from the properties of data with the same names.
            string sql = @"
                IF EXISTS (SELECT 1 FROM ECP_DiccionarioPedidos WHERE ClienteId = @ClienteId AND FraseWhatsApp = @FraseWhatsApp)
                    UPDATE ECP_DiccionarioPedidos SET ProductID = @ProductID WHERE ClienteId = @ClienteId AND FraseWhatsApp = @FraseWhatsApp
                ELSE
                    INSERT INTO ECP_DiccionarioPedidos (ClienteId, FraseWhatsApp, ProductID) VALUES (@ClienteId, @FraseWhatsApp, @ProductID)";
            await db.ExecuteAsync(sql, data);
        }

        public async Task<dynamic?> GetPrecioEspecificoAsync(int productId, int clienteId)
        {
            using var db = new SqlConnection(_connectionString);

            // Base price precedence is the nonzero customer-specific price, then the nonzero
            // customer-type price, then PriceList. Example: csp 0, sp 90, list 100 gives 90, and
            // with TaxPerc 0.16 PrecioConImpuesto is ROUND(90 * 1.16, 2) = 104.40. The inner joins
            // to customer and type list mean an unknown client or type yields no row. A second
            // result set returns the product's volume tiers.
            string sql = @"
                SELECT
                    lt.CustomerTypeName AS NombreLista,
                    ISNULL(NULLIF(csp.SalePrice, 0), ISNULL(NULLIF(sp.SalePrice, 0), p.PriceList)) AS PrecioBase,
                    p.TaxPerc AS TasaImpuesto,
                    ROUND((ISNULL(NULLIF(csp.SalePrice, 0), ISNULL(NULLIF(sp.SalePrice, 0), p.PriceList))) * (1 + p.TaxPerc), 2) AS PrecioConImpuesto,
                    ISNULL(p.SalePriceTypeID, 0) AS SalePriceTypeID,
                    p.PriceList AS PrecioListaOficial
                FROM orgProduct p WITH(NOLOCK)
                INNER JOIN orgCustomer c WITH(NOLOCK) ON c.BusinessEntityID = @clienteId
                INNER JOIN vwLBSCustomerTypeList lt WITH(NOLOCK) ON c.CustomerTypeID = lt.CustomerTypeID
                LEFT JOIN orgProductCustomerTypeSalePrice sp WITH(NOLOCK) ON p.ProductID = sp.ProductID AND c.CustomerTypeID = sp.CustomerTypeID
                LEFT JOIN orgProductCustomerSalePrice csp WITH(NOLOCK) ON p.ProductID = csp.ProductID AND c.CustomerID = csp.CustomerID
                WHERE p.ProductID = @productId;

                SELECT VolumeUntil, SalePricePercent FROM orgProductPriceVolume WITH(NOLOCK) WHERE ProductID = @productId ORDER BY VolumeUntil ASC;
            ";

            using var multi = await db.QueryMultipleAsync(sql, new { productId, clienteId });

            // Result sets must be read in the order the batch emits them: the price row first,
            // then the volume tiers.
            var item = await multi.ReadFirstOrDefaultAsync<dynamic>();
            var escalas = (await multi.ReadAsync<dynamic>()).ToList();

            if (item != null)
            {
                var row = (IDictionary<string, object>)item;
                // The column may arrive as int, short or byte depending on its SQL type; any other
                // type leaves the value at 0.
                int saleTypeId = 0;
                if (row["SalePriceTypeID"] is int v) saleTypeId = v;
                else if (row["SalePriceTypeID"] is short v2) saleTypeId = v2;
                else if (row["SalePriceTypeID"] is byte v3) saleTypeId = v3;
                // Volume tiers are attached only when SalePriceTypeID is 1; otherwise Escalas is
                // an empty list so callers can always read the key.
                row["Escalas"] = saleTypeId == 1 ? escalas : new List<dynamic>();
                return row;
            }
            return null;
        }
        public async Task<IEnumerable<dynamic>> GetListaPreciosFrecuentesAsync(int clienteId)
            {
                using var db = new SqlConnection(_connectionString);

                // Historial counts each product's line items for the client. The main query lists
                // up to 150 products marked ForSale 'SI', using the same three-level price
                // precedence as GetPrecioEspecificoAsync. The customer joins are LEFT, so an
                // unknown client still gets list prices and the 'General' list name.
                string sql = @"
                WITH Historial AS (
                    SELECT 
                        d.ProductID,
                        COUNT(d.ProductID) AS Frecuencia,
                        MAX(doc.DateDocument) AS UltimaCompra
                    FROM docDocument doc WITH(NOLOCK)
                    INNER JOIN docDocumentItem d WITH(NOLOCK) ON doc.DocumentID = d.DocumentID
                    WHERE doc.BusinessEntityID = @clienteId
                      AND doc.CancelledOn IS NULL
                      AND d.DeletedOn IS NULL
                    GROUP BY d.ProductID
                )
                SELECT TOP 150
                    p.ProductID AS Id,
                    p.ProductKey AS Codigo,
                    p.ProductName AS Descripcion,
                    ISNULL(h.Frecuencia, 0) AS Frecuencia,
                    h.UltimaCompra,
                    ISNULL(ct.CustomerTypeName, 'General') AS NombreLista,
                    p.Category1 AS Familia,
                    '' AS Impuestos,
                    ISNULL(NULLIF(csp.SalePrice, 0), ISNULL(NULLIF(sp.SalePrice, 0), p.PriceList)) AS PrecioSinImpuesto,
                    ISNULL(op.SalePriceTypeID, 0) AS SalePriceTypeID,
                    (SELECT VolumeUntil, SalePricePercent FROM orgProductPriceVolume pv WITH(NOLOCK) WHERE pv.ProductID = p.ProductID ORDER BY VolumeUntil ASC FOR JSON PATH) AS EscalasJson
                FROM vwLBSProductList p WITH(NOLOCK)
                LEFT JOIN orgProduct op WITH(NOLOCK) ON p.ProductID = op.ProductID
                LEFT JOIN Historial h ON p.ProductID = h.ProductID
                LEFT JOIN orgCustomer c ON c.BusinessEntityID = @clienteId AND c.DeletedOn IS NULL
                LEFT JOIN vwLBSCustomerTypeList ct WITH(NOLOCK) ON c.CustomerTypeID = ct.CustomerTypeID
                LEFT JOIN orgProductCustomerTypeSalePrice sp WITH(NOLOCK) ON p.ProductID = sp.ProductID AND c.CustomerTypeID = sp.CustomerTypeID
                LEFT JOIN orgProductCustomerSalePrice csp WITH(NOLOCK) ON p.ProductID = csp.ProductID AND c.CustomerID = csp.CustomerID
                WHERE p.ForSale = 'SI'
                ORDER BY h.Frecuencia DESC, p.ProductName ASC";

                return await db.QueryAsync<dynamic>(sql, new { clienteId });
            }
        }
    }
