/*
 * Reads POS catalogs through Dapper: warehouses, branches and products. It uses two connections.
 * One is a catalog connection fixed at construction. The other is the current company's
 * connection, read from ICompanyContext on each access and used only by product search. Each
 * method opens its own connection and maps aliased columns onto its result type.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Repositories;

/// <summary>
/// Repositório de catálogos POS — productos, almacenes, sucursales.
/// </summary>
public class CatalogRepository : ICatalogRepository
{
    // Guarda a ConnectionString independente do catálogo atual da empresa
    // — necessário para ler productos/almacenes globais no POS.
    private readonly string _connCatalogo;
    private readonly ICompanyContext _companyCtx;

    // Lê del ICompanyContext de cada instância, datos de la cookie.
    private string _connIBC => _companyCtx.ConnectionString;

    public CatalogRepository(IConfiguration configuration, ICompanyContext companyContext)
    {
        _companyCtx = companyContext;
        // This must run after _companyCtx is assigned, because the fallback reads the company
        // connection through it. When no Catalogo string exists, that construction-time company
        // connection becomes the fixed catalog connection.
        _connCatalogo = configuration.GetConnectionString("Catalogo") ?? _connIBC;
    }

    // =========================================================================
    // CATÁLOGOS GLOBALES
    // =========================================================================

    /// <summary>
    /// Retorna almacenes del catálogo global (GetAlmacenFromGlobal).
    /// </summary>
    public async Task<IEnumerable<AlmacenInfo>> GetAlmacenesGlobalAsync()
    {
        await using var conn = new SqlConnection(_connCatalogo);
        const string sql = @"
            SELECT idalmacen         AS IdAlmacen,
                   clave_almacen     AS ClaveAlmacen,
                   descripcion       AS Descripcion
            FROM   dbo.Cat_Almacen
            ORDER  BY clave_almacen";
        // Aliases map the snake_case columns onto AlmacenInfo, and rows are ordered by warehouse
        // key.
        return await conn.QueryAsync<AlmacenInfo>(sql);
    }



    // =========================================================================
    // SUCURSALS
    // =========================================================================

    /// <summary>
    /// Retorna sucursales disponibles.
    /// </summary>
    public async Task<IEnumerable<POS_Sucursal>> GetSucursalesAsync(int userId, string rol)
    {
        await using var conn = new SqlConnection(_connCatalogo);

        // ISNULL(S.activo, 1) = 1 treats a NULL activo as active, so only rows explicitly marked
        // inactive are excluded.
        var sql = @"SELECT S.idsucursal,
                           S.nombre,
                           S.observaciones,
                           S.activo,
                           S.fecha_alta,
                           S.directorio,
                           S.clave_sat,
                           S.razon_social,
                           S.rfc,
                           S.nombre_comercial,
                           S.domicilio_fiscal,
                           S.codigo_postal,
                           S.regimen_fiscal,
                           S.es_matriz
                    FROM   POS_Sucursal AS S
                    WHERE  ISNULL(S.activo, 1) = 1
                    ORDER BY S.nombre";

        return (await conn.QueryAsync<POS_Sucursal>(sql)).ToList();
    }

    public async Task<POS_Sucursal?> GetSucursalAsync(int id)
    {
        await using var conn = new SqlConnection(_connCatalogo);
        // Returns null when no branch has this id. SELECT * depends on column names matching
        // POS_Sucursal properties.
        return await conn.QueryFirstOrDefaultAsync<POS_Sucursal>(
            "SELECT * FROM POS_Sucursal WHERE idsucursal = @id", new { id });
    }

    // =========================================================================
    // PRODUCTOS — Tabla AdmProducto (tabla legacy SAE/Comercial)
    // =========================================================================

    /// <summary>
    /// Busca productos active en la tabla AdmProducto.
    /// Soporta búsqueda multi-término: cada palabra separada por espacio
    /// debe encontrarse en clave o nombre (igual que SQL_BuscarPrecios de Comercial).
    /// </summary>
    public async Task<IEnumerable<ProductoBusquedaRow>> BuscarProductosAsync(string query)
    {
        // Blank or null input returns an empty list without touching the database. This also
        // guarantees at least one term below, so the clause is never an empty AND ().
        if (string.IsNullOrWhiteSpace(query)) return Array.Empty<ProductoBusquedaRow>();

        await using var conn = new SqlConnection(_connIBC);

        // Dividir el query en palabras (igual al VB.NET que itera por C_BUSQUEDA)
        var normalized = query.Trim().ToUpper();
        // For example, "  caja  roja " becomes "CAJA ROJA" and splits into ["CAJA", "ROJA"];
        // RemoveEmptyEntries drops the gaps left by repeated spaces.
        var terms = normalized
            .Split(' ', StringSplitOptions.RemoveEmptyEntries);

        var searchParams = new DynamicParameters();
        string whereTerms = " AND (";

        // Insertamos los parámetros de búsqueda
        for (int i = 0; i < terms.Length; i++)
        {
            // Only the parameter name is spliced into the SQL, while the value is bound. For the
            // example this gives AND ((refProducto + descProducto) LIKE @term0 AND ... LIKE
            // @term1) with %CAJA% and %ROJA%. Each word must occur in code plus description, in
            // any order.
            string pName = $"@term{i}";
            searchParams.Add(pName, $"%{terms[i]}%");
            whereTerms = string.Concat(whereTerms, i == 0 ? "" : " AND ", "(AdmProducto.refProducto + AdmProducto.descProducto) LIKE ", pName);
        }
        whereTerms = string.Concat(whereTerms, ")");

        searchParams.Add("@term", $"%{normalized}%");
        searchParams.Add("@exact", normalized);

        // TOP 50 is applied after ordering by refProducto. Existencia and AdmUnidadMedida are
        // constant 1, and Ieps or Iva is NULL when no matching key row exists.
        string sql = @"SELECT TOP 50
    AdmProducto.refProducto    AS Clave,
    AdmProducto.descProducto   AS Descripcion,
    1 AS Existencia,
    dbo.RedondearAvanzado(AdmProducto.codParidadCompra, 4) AS ParidadRef,
    (SELECT cliquidacostoporcent FROM AdmClaves     WHERE AdmClaves.idClaveDoctoCom      = AdmProducto.codFamilia)    AS Ieps,
    (SELECT cliquidaCostoporcent FROM AdmClaveSATIVA WHERE AdmClaveSATIVA.idClaveDoctoCom = AdmProducto.codCapitulo)  AS Iva,
    AdmProducto.valImpuesto1   AS PorIepsProducto,
    AdmProducto.valImpuesto2   AS PorIvaProducto,
    AdmProducto.codIdItem      AS IdProducto,
    1 AS AdmUnidadMedida,
    AdmProducto.codUnidadMedidaVenta AS IdUnidad
FROM AdmProducto
WHERE AdmProducto.estatusProducto = 1
 " + whereTerms + @"
ORDER BY AdmProducto.refProducto";

        return await conn.QueryAsync<ProductoBusquedaRow>(sql, searchParams);
    }

    /// <summary>
    /// Busca un producto por su clave en la tabla AdmProducto (legacy ERP).
    /// </summary>
    public async Task<AdmProducto?> GetProductoERPAsync(string code)
    {
        // Extraer el nombre de BD de la conexión de catálogo (ej. "Base-81" de "Data Source=localhost;Initial Catalog=Base-81;...")
        var builder = new SqlConnectionStringBuilder(_connCatalogo);
        var dbName = builder.InitialCatalog;
        // Without a database name in the catalog connection string, null is returned and no query
        // runs.
        if (string.IsNullOrEmpty(dbName)) return null;

        await using var conn = new SqlConnection(_connCatalogo);

        // Doubling closing brackets keeps the name one quoted identifier; for example, Base]1
        // becomes [Base]]1].
        var safeDbName = dbName.Replace("]", "]]");

        string sql = $@"
SELECT TOP 1
    AdmProducto.refProducto       AS cve_prod,
    AdmProducto.descProducto      AS DESCR1,
    AdmProducto.precio1Producto   AS PRECIO1,
    AdmProducto.precio4Producto   AS PRECIO4,
    AdmProducto.codParidadCompra  AS PARIDAD,
    AdmProducto.refProducto       AS REFEREN,
    AdmProducto.estatusProducto   AS ACTIVO,
    AdmProducto.valImpuesto1      AS IMPUESTO1,
    AdmProducto.valImpuesto2      AS IMPUESTO2,
    AdmProducto.codClaveSatTipoFactor AS CVE_TIP_FAC,
    AdmProducto.codClaveProducto  AS CVE_PROD_SAT,
    AdmProducto.claveOriginalProducto AS CVE_CAPITU
FROM [{safeDbName}].dbo.AdmProducto AS AdmProducto
WHERE AdmProducto.refProducto = @code";

        // The code is bound and compared exactly. Returns the first match mapped onto AdmProducto
        // through the aliases, or null when nothing matches.
        return await conn.QueryFirstOrDefaultAsync<AdmProducto>(sql, new { code });
    }
}
