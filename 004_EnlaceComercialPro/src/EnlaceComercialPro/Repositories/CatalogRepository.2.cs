/*
 * Reads depot and product catalog data with Dapper over two SQL Server connection strings. Depot
 * lookups and the ERP product lookup use the ConexionBritevex setting, falling back to the company
 * context's connection. Product search uses the company context's connection. Each method opens
 * its own SqlConnection, runs one query and disposes the connection when it returns.
 */
using Dapper;
using EnlaceComercialPro.Models;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Repositories
{
    public class CatalogRepository : ICatalogRepository
    {
        private readonly Services.ICompanyContext _companyContext;
        private readonly string _connBritevex;

        /// <summary>
        /// Read on every access, so product search uses whatever connection string the company
        /// context holds at call time.
        /// </summary>
        private string _connZALSAZO => _companyContext.ConnectionString;

        public CatalogRepository(IConfiguration configuration, Services.ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            // _companyContext must be assigned first because the fallback reads it. The fallback
            // is captured once here, so later changes to the company context do not reach the
            // depot and ERP queries.
            _connBritevex = configuration.GetConnectionString("ConexionBritevex") ?? _connZALSAZO;
        }

        public async Task<IEnumerable<AlmacenInfo>> GetAlmacenesGlobalAsync()
        {
            using var db = new SqlConnection(_connBritevex);
            return await db.QueryAsync<AlmacenInfo>("SELECT DepotID as Id, DepotName as Nombre, DepotID as DepotID FROM orgDepot WITH(NOLOCK) ORDER BY DepotName");
        }

        public async Task<IEnumerable<POS_Sucursal>> GetSucursalesAsync(int userId, string rol)
        {
            using var db = new SqlConnection(_connBritevex);

            string sql = $@"SELECT DepotID as Id, DepotName as Nombre, DepotID as DepotID 
                       FROM orgDepot WITH(NOLOCK) 
                       ORDER BY DepotName";
            
            var result = await db.QueryAsync<POS_Sucursal>(sql);
            return result.ToList();
        }

        public async Task<POS_Sucursal?> GetSucursalAsync(int id)
        {
            using var db = new SqlConnection(_connBritevex);
            return await db.QueryFirstOrDefaultAsync<POS_Sucursal>("SELECT DepotID as Id, DepotName as Nombre, DepotID as DepotID FROM orgDepot WHERE DepotID = @id", new { id });
        }



        public async Task<IEnumerable<ProductoBusquedaRow>> BuscarProductosAsync(string query)
        {
            // Blank input returns early, because with no words the WHERE clause would start with
            // an empty "()", which SQL Server rejects.
            if (string.IsNullOrWhiteSpace(query)) return Array.Empty<ProductoBusquedaRow>();

            // Búsqueda gradual (Lego): cada palabra actúa como un filtro estricto (AND).
            // Esto permite encontrar coincidencias exactas aunque las palabras estén desordenadas.
            // Cubre: Nombre del artículo (ProductName) y Código (ProductKey).
            string normalizedQuery = query.Trim().ToUpper();
            var words = normalizedQuery.Split(' ', StringSplitOptions.RemoveEmptyEntries);

            var dParams = new DynamicParameters();
            string whereClause = "(";

            // Every word must appear in ProductName, and that group is ORed with a key match on
            // the whole query. For " tornillo  3/8 " this gives (UPPER(ProductName) LIKE @t0 AND
            // UPPER(ProductName) LIKE @t1) OR UPPER(ProductKey) LIKE @fullQuery, with @t0 =
            // %TORNILLO%, @t1 = %3/8% and @fullQuery = %TORNILLO 3/8%.
            for (int i = 0; i < words.Length; i++)
            {
                string paramName = $"@t{i}";
                dParams.Add(paramName, $"%{words[i]}%");
                whereClause += (i == 0 ? "" : " AND ") + $"UPPER(ProductName) LIKE {paramName}";
            }
            
            whereClause += ") OR UPPER(ProductKey) LIKE @fullQuery";
            dParams.Add("@fullQuery", $"%{normalizedQuery}%");
            dParams.Add("@exactQuery", normalizedQuery);

            using var db = new SqlConnection(_connZALSAZO);
            // At most 20 rows come back. A product whose key equals the normalized query sorts
            // first, and the rest sort by name.
            string sql = @"SELECT TOP 20 ProductID AS id, ISNULL(ProductKey, '') AS codigoBarras, ProductName AS nombre,
            CAST(ISNULL(PriceList, 0) AS DECIMAL(18,2)) AS precio, ISNULL(Category1, '') AS familia, ClaveUnidad
            FROM vwLBSProductList WITH(NOLOCK) WHERE " + whereClause + @"
            ORDER BY CASE WHEN UPPER(ProductKey) = @exactQuery THEN 0 ELSE 1 END, ProductName";
            
            return await db.QueryAsync<ProductoBusquedaRow>(sql, dParams);
        }

        public async Task<AdmProducto?> GetProductoERPAsync(string code)
        {
            using var db = new SqlConnection(_connBritevex);
            // The ERP table is addressed by a three-part name in this connection string's catalog.
            // With no Initial Catalog set, the method returns null without querying.
            var builder = new SqlConnectionStringBuilder(_connBritevex);
            string dbName = builder.InitialCatalog;
            if (string.IsNullOrEmpty(dbName)) return null;

            // A closing bracket in the database name is doubled so the name stays inside its [ ]
            // delimiters. CEXISTENCIA is always returned as 0.
            string sql = "SELECT CIDPRODUCTO, CCODIGOPRODUCTO, CNOMBREPRODUCTO, 0 as CEXISTENCIA FROM [" + dbName.Replace("]", "]]") + "].[dbo].[admProductos] WHERE CCODIGOPRODUCTO = @code";
            return await db.QueryFirstOrDefaultAsync<AdmProducto>(sql, new { code });
        }
    }
}
