/*
 * Runs read-only SQL Server queries for products through Dapper, and each method opens its own
 * connection from the given connection string and disposes it on return. The listing and ID
 * queries build the same text, category and type filter fragments and take their ORDER BY from one
 * whitelist, so both return products in a consistent order. Department scoping works the same way
 * in every scoped query: filtrar 0 turns it off, and any other value keeps rows whose
 * IdDepartamento is in deps. Tax-catalog lookups first resolve a description column through a
 * process-wide cache and then append it to their select.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

/// <summary>
/// Consultas de solo lectura de Productos (listado paginado, filtros, detalle,
/// kardex). Cada método recibe la cadena de conexión.
/// </summary>
public static class ProductosConsultasDatos
{
    /// <summary>
    /// Backslash is escaped first so the backslashes added for % and _ are not doubled again; this
    /// pairs with ESCAPE '\' in the queries. For example, "10%_a" becomes "10\%\_a", and null
    /// becomes an empty string.
    /// </summary>
    public static string EscLike(string s) =>
        (s ?? "").Replace("\\", "\\\\").Replace("%", "\\%").Replace("_", "\\_");

    /// <summary>Mapea el sortBy del cliente a una columna permitida y valida la dirección.</summary>
    private static readonly Dictionary<string, string> ColumnasOrden = new(StringComparer.OrdinalIgnoreCase)
    {
        ["nombre"] = "Nombre", ["sku"] = "SKU", ["categoria"] = "Categoria",
        ["tipo"] = "TipoProductoId", ["claveSAT"] = "ClaveProdServ", ["unidad"] = "ClaveUnidad",
        ["precioBase"] = "PrecioBase", ["stock"] = "StockActual", ["costo"] = "CostoPromedio",
        ["predeterminado"] = "Predeterminado", ["activo"] = "Activo",
    };

    public static string OrdenListar(string? sortBy, string? sortDir)
    {
        // A null or unknown sortBy falls back to Nombre, so only whitelisted column names are ever
        // interpolated into the SQL.
        var col = sortBy != null && ColumnasOrden.TryGetValue(sortBy, out var c) ? c : "Nombre";
        // Any value other than "asc", including null, sorts descending.
        var dir = string.Equals(sortDir, "asc", StringComparison.OrdinalIgnoreCase) ? "ASC" : "DESC";
        // Ties on the default flag are broken by name so the page order stays stable.
        if (string.Equals(col, "Predeterminado", StringComparison.Ordinal))
            return $"Predeterminado {dir}, Nombre ASC";
        if (string.Equals(col, "Activo", StringComparison.Ordinal))
            return $"Activo {dir}, Nombre ASC";
        // The CASE puts nulls last in either direction. For example, sortBy "precioBase" with
        // sortDir "asc" yields "CASE WHEN PrecioBase IS NULL THEN 1 ELSE 0 END, PrecioBase ASC,
        // Nombre ASC".
        return $"CASE WHEN {col} IS NULL THEN 1 ELSE 0 END, {col} {dir}, Nombre ASC";
    }

    private static string FiltroTexto(string? q) => string.IsNullOrEmpty(q) ? "" :
        " AND (p.Nombre COLLATE Latin1_General_CI_AI like '%' + @q + '%' ESCAPE '\\' or p.SKU COLLATE Latin1_General_CI_AI like '%' + @q + '%' ESCAPE '\\'" +
        " or p.CodigoBarras COLLATE Latin1_General_CI_AI like '%' + @q + '%' ESCAPE '\\' or p.SKUAlterno1 COLLATE Latin1_General_CI_AI like '%' + @q + '%' ESCAPE '\\'" +
        " or p.SKUAlterno2 COLLATE Latin1_General_CI_AI like '%' + @q + '%' ESCAPE '\\')";

    /// <summary>
    /// Category is compared for equality, ignoring case and accents.
    /// </summary>
    private static string FiltroCategoria(string? categoria) => string.IsNullOrEmpty(categoria) ? "" :
        " AND p.Categoria = @categoria COLLATE Latin1_General_CI_AI";

    private static string FiltroTipo(int? tipoId) => tipoId.HasValue ? " AND p.TipoProductoId = @tipoId" : "";

    /// <summary>Nombres admitidos para la columna de descripción de las tablas de catálogo SAT.</summary>
    private static readonly string[] ColumnasDescripcion = ["ProdSAT", "UnidadSAT", "RegimenFiscalSAT", "FormaPago"];

    /// <summary>Fragmento de descripción por servidor, base y tabla, cacheado de forma permanente.</summary>
    private static readonly System.Collections.Concurrent.ConcurrentDictionary<string, string> CacheColumnas = new();

    /// <summary>
    /// Sends the page query and the count in one batch with the same WHERE text, so Total counts
    /// every matching row, not just the rows of the current page.
    /// </summary>
    public static async Task<(List<object> Rows, int Total)> ListarAsync(string cs, string? q, string? categoria,
        int? tipoId, bool conStock, string? sortBy, string? sortDir, int offset, int limit, int filtrar, IEnumerable<int> deps)
    {
        using var db = new SqlConnection(cs);
        var where = FiltroTexto(q) + FiltroCategoria(categoria) + FiltroTipo(tipoId)
            + (conStock ? " AND p.StockActual > 0" : "");
        var orden = OrdenListar(sortBy, sortDir);
        // OFFSET/FETCH needs an ORDER BY, and OrdenListar always provides one; Dapper expands
        // @deps into an IN list.
        var sql = $"SELECT p.IdProducto, p.SKU, p.Nombre, p.Categoria, p.TipoProductoId, p.ClaveProdServ, p.ClaveUnidad, p.SKUAlterno1, p.SKUAlterno2, p.CodigoBarras, p.IdProveedorPrincipal, p.RequiereSerieLote, p.ManejaCaducidad, p.ManejaCertificadoSAT, p.StockActual, p.StockMinimo, p.PrecioBase, p.PrecioUnidad, p.IvaPct, p.IepsPct, p.ExentoIVA, p.ExentoIEPS, p.DescuentoLineaPct, p.CostoPromedio, p.Predeterminado, p.Activo, p.FechaCreacion, p.UsuarioRegistro, p.FechaActualizacion, p.RowVersion FROM Productos p WHERE 1=1 AND (@filtrar = 0 OR p.IdDepartamento IN @deps){where} ORDER BY {orden} OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY; "
            + $"SELECT COUNT(*) FROM Productos p WHERE 1=1 AND (@filtrar = 0 OR p.IdDepartamento IN @deps){where};";
        // Every parameter is always sent, even when its filter fragment is absent; the defaults ""
        // and 0 are then simply not referenced.
        using var grid = await db.QueryMultipleAsync(sql, new
        {
            offset,
            limit,
            q = EscLike(q ?? ""),
            categoria = categoria ?? "",
            tipoId = tipoId ?? 0,
            filtrar,
            deps,
        });
        // Results must be read in statement order, the rows first and then the single count.
        var rows = (await grid.ReadAsync<object>()).ToList();
        var total = await grid.ReadSingleAsync<int>();
        return (rows, total);
    }

    /// <summary>
    /// Applies the same filters as ListarAsync but without paging, using the default order from
    /// OrdenListar(null, null), which sorts by name descending.
    /// </summary>
    public static async Task<IEnumerable<long>> IdsFiltradosAsync(string cs, string? q, string? categoria,
        int? tipoId, bool conStock, int filtrar, IEnumerable<int> deps)
    {
        using var db = new SqlConnection(cs);
        var where = FiltroTexto(q) + FiltroCategoria(categoria) + FiltroTipo(tipoId);
        var sql = $"SELECT p.IdProducto FROM Productos p WHERE 1=1{(conStock ? " AND p.StockActual > 0" : "")} AND (@filtrar = 0 OR p.IdDepartamento IN @deps){where} ORDER BY {OrdenListar(null, null)}";
        return await db.QueryAsync<long>(sql, new
        {
            q = EscLike(q ?? ""),
            categoria = categoria ?? "",
            tipoId = tipoId ?? 0,
            filtrar,
            deps,
        });
    }

    public static async Task<(object? Producto, List<object> Bodegas)> DetalleAsync(string cs, long id, int filtrar, IEnumerable<int> deps)
    {
        using var db = new SqlConnection(cs);
        // A missing product and a product outside the allowed departments both return null here.
        var prod = await db.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT * FROM Productos p WHERE p.IdProducto = @id AND (@filtrar = 0 OR p.IdDepartamento IN @deps)",
            new { id, filtrar, deps });
        // On that null, the warehouse query is skipped and an empty list is returned.
        if (prod == null) return (null, []);
        // The LEFT JOIN with ISNULL lists every active, non-deleted warehouse and gives 0 where it
        // holds no stock; SUM merges several stock rows of the same warehouse into one.
        var bodegas = await db.QueryAsync<object>(
            "SELECT b.IdBodega, b.Nombre, ISNULL(SUM(s.Cantidad),0) AS Cantidad FROM Bodegas b LEFT JOIN StockBodega s ON s.IdBodega=b.IdBodega AND s.IdProducto=@id WHERE b.Activo=1 AND b.Eliminado=0 GROUP BY b.IdBodega, b.Nombre ORDER BY b.Nombre;",
            new { id, filtrar, deps });
        return (prod, [.. bodegas]);
    }

    public static async Task<IEnumerable<object>> KardexAsync(string cs, long id, int limit, int filtrar, IEnumerable<int> deps)
    {
        using var db = new SqlConnection(cs);
        // Sorts newest first; MovimientoId breaks ties between movements that share a timestamp.
        // The department check goes through an EXISTS on Productos because the movements table is
        // filtered by ProductoId.
        const string sql = "SELECT TOP (@limit) MovimientoId,TipoMovimiento,FechaMovimiento,CantidadEntrada,CantidadSalida,SaldoResultante,CostoPromedioEnMomento,Referencia,BodegaOrigenId,BodegaDestinoId,ProveedorId,ClienteId,OrdenCompraId,VentaId,UsuarioResponsable FROM Inventario_MovimientosMercancia m WHERE m.ProductoId=@id AND (@filtrar = 0 OR EXISTS (SELECT 1 FROM Productos p WHERE p.IdProducto = m.ProductoId AND p.IdDepartamento IN @deps)) ORDER BY FechaMovimiento DESC, MovimientoId DESC";
        return await db.QueryAsync<object>(sql, new { id, limit, filtrar, deps });
    }

    /// <summary>
    /// Una fila por orden de compra (NO por proveedor) y por producto: el mismo producto
    /// comprado a un mismo proveedor en dos OCs distintas aparece como dos filas.
    /// </summary>
    public static async Task<IEnumerable<object>> ProveedoresAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        // NumeroTicket is filled only when TablaTieneCampo reports that column, and the name uses
        // RazonComercial when reported, otherwise RazonSocial. The inner join to Proveedores drops
        // orders without a matching supplier, and canceled or inactive orders are excluded.
        var tieneTicket = await db.ExecuteScalarAsync<int>("SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.TablaTieneCampo('OrdenesCompra','NumeroTicket')) THEN 1 ELSE 0 END;") == 1;
        var tieneComercial = await db.ExecuteScalarAsync<int>("SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.TablaTieneCampo('Proveedores','RazonComercial')) THEN 1 ELSE 0 END;") == 1;
        var sql = "SELECT oc.IdOrdenCompra AS OrdenCompraId, p.IdProveedor AS ProveedorId, " +
            (tieneTicket ? "oc.NumeroTicket" : "NULL") + " AS NumeroTicket, " +
            (tieneComercial ? "p.RazonComercial" : "p.RazonSocial") + " AS RazonSocial, " +
            "oc.FechaEmision AS FechaCompra, d.CostoUnitario AS PrecioCompra, " +
            "'Compra' AS Origen FROM OrdenesCompraDetalle d " +
            "JOIN OrdenesCompra oc ON oc.IdOrdenCompra = d.IdOrdenCompra AND (oc.ProveedorId IS NOT NULL OR oc.CatalogoCompraCodigo IS NULL) " +
            "JOIN Proveedores p ON p.IdProveedor = oc.ProveedorId " +
            "WHERE d.IdProducto = @id AND oc.EstadoAprobacion <> 'Cancelada' AND oc.Activo = 1 " +
            "ORDER BY oc.FechaEmision DESC, oc.IdOrdenCompra DESC";
        return await db.QueryAsync<object>(sql, new { id });
    }

    public static async Task<IEnumerable<string>> CategoriasAsync(string cs)
    {
        using var db = new SqlConnection(cs);
        // Collects the non-null purchase and sale catalog codes of active purchase orders; UNION
        // and DISTINCT leave each code once, sorted.
        return await db.QueryAsync<string>("SELECT DISTINCT c.CatalogoCodigo FROM (SELECT CatalogoCompraCodigo AS CatalogoCodigo FROM OrdenesCompra WHERE Activo = 1 AND CatalogoCompraCodigo IS NOT NULL UNION SELECT CatalogoVentaCodigo AS CatalogoCodigo FROM OrdenesCompra WHERE Activo = 1 AND CatalogoVentaCodigo IS NOT NULL) c ORDER BY c.CatalogoCodigo;");
    }

    public static async Task<(List<object> Filas, Dictionary<string, int> Conteos)> UsosAsync(string cs, long id, int limit, int filtrar, IEnumerable<int> deps)
    {
        using var db = new SqlConnection(cs);
        // Returns only the latest limit movements, newest first.
        var filas = await db.QueryAsync<object>(
            "SELECT TOP (@limit) m.MovimientoId, m.TipoMovimiento, m.FechaMovimiento, m.Referencia, m.VentaId, m.OrdenCompraId FROM Inventario_MovimientosMercancia m WHERE m.ProductoId = @id AND (@filtrar = 0 OR EXISTS (SELECT 1 FROM Productos p WHERE p.IdProducto = m.ProductoId AND p.IdDepartamento IN @deps)) ORDER BY m.FechaMovimiento DESC, m.MovimientoId DESC;",
            new { id, limit, filtrar, deps });
        // Counts by type cover all movements of the product, not just the limited rows above;
        // GROUP BY makes each type appear once as a dictionary key.
        var conteos = await db.QueryAsync<(string, int)>(
            "SELECT m.TipoMovimiento, COUNT(*) FROM Inventario_MovimientosMercancia m WHERE m.ProductoId = @id AND (@filtrar = 0 OR EXISTS (SELECT 1 FROM Productos p WHERE p.IdProducto = m.ProductoId AND p.IdDepartamento IN @deps)) GROUP BY m.TipoMovimiento;",
            new { id, filtrar, deps });
        return (filas.ToList(), conteos.ToDictionary(x => x.Item1, x => x.Item2));
    }

    public static async Task<IEnumerable<object>?> BitacoraAsync(string cs, long productId)
    {
        using var db = new SqlConnection(cs);
        // Returns null when the log table does not exist, which callers can tell apart from an
        // empty log.
        if (await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID('dbo.Productos_Bitacora') IS NULL THEN 0 ELSE 1 END;") == 0)
            return null;
        return await db.QueryAsync<object>(
            "SELECT * FROM dbo.Productos_Bitacora WHERE IdProducto = @productId ORDER BY Fecha DESC;",
            new { productId });
    }

    private static async Task<string> ColumnaDescripcionAsync(SqlConnection db, string tabla, Microsoft.Extensions.Logging.ILogger? logger)
    {
        // Cachea incluso la ausencia.
        var instancia = db.DataSource + "|" + db.Database + "|" + tabla;
        if (CacheColumnas.TryGetValue(instancia, out var cached)) return cached;
        string resultado = "";
        try
        {
            // Takes the first whitelisted column by column position when a table has more than
            // one.
            var nombre = await db.QueryFirstOrDefaultAsync<string>(
                "SELECT TOP 1 c.name FROM sys.columns c WHERE c.object_id = OBJECT_ID(@t) AND c.name IN @cols ORDER BY c.column_id;",
                new { t = tabla, cols = ColumnasDescripcion });

            // Maps the name back to the whitelisted spelling, so only these fixed names are
            // bracketed into SQL. The fragment adds both Descripcion and Nombre aliases.
            var columna = nombre == null ? null : Array.Find(ColumnasDescripcion, c => c.Equals(nombre, StringComparison.OrdinalIgnoreCase));
            if (columna != null)
                resultado = $", [{columna}] AS Descripcion, [{columna}] AS Nombre";
            // An empty result is cached too, so a table without a matching column is not queried
            // again while the process runs.
            CacheColumnas[instancia] = resultado;
        }
        // Best-effort: la descripción no debe tumbar la consulta.
        catch (Exception ex) { logger?.LogError(ex, "No se pudo resolver el nombre de catálogo para {Tabla}", tabla); }
        return resultado;
    }

    public static async Task<List<object>> ClavesProdServAsync(string cs, string? q, int limit, Microsoft.Extensions.Logging.ILogger? logger)
    {
        using var db = new SqlConnection(cs);
        var columna = await ColumnaDescripcionAsync(db, "SAT_ClaveProdServ", logger);
        string sql;
        object parametros;
        // A query shorter than two characters lists the first keys in key order. The length is
        // checked before trimming.
        if (string.IsNullOrEmpty(q) || q.Length < 2)
        {
            sql = "SELECT TOP (@lim) Clave AS ClaveSat" + columna + " FROM SAT_ClaveProdServ ORDER BY Clave;";
            parametros = new { lim = limit };
        }
        else
        {
            var qLike = "%" + EscLike(q.Trim()) + "%";
            // Keys that start with the text come before keys that only contain it. For example, q
            // " 011 " gives qStart "011%" and qLike "%011%".
            sql = "SELECT TOP (@lim) Clave AS ClaveSat" + columna + " FROM SAT_ClaveProdServ WHERE Clave LIKE @qStart ESCAPE '\\' OR Clave LIKE @qLike ESCAPE '\\' ORDER BY CASE WHEN Clave LIKE @qStart ESCAPE '\\' THEN 0 ELSE 1 END, Clave;";
            parametros = new { lim = limit, qLike, qStart = EscLike(q.Trim()) + "%" };
        }
        return (await db.QueryAsync<object>(sql, parametros)).ToList();
    }

    public static async Task<List<object>> ClavesUnidadAsync(string cs, string? q, int limit, Microsoft.Extensions.Logging.ILogger? logger)
    {
        using var db = new SqlConnection(cs);
        var columna = await ColumnaDescripcionAsync(db, "SAT_ClaveUnidad", logger);
        string sql;
        object parametros;
        // Unlike the product-key lookup, any non-empty text, even one character, filters.
        if (string.IsNullOrEmpty(q))
        {
            sql = "SELECT TOP (@lim) Clave AS ClaveSat" + columna + " FROM SAT_ClaveUnidad ORDER BY Clave;";
            parametros = new { lim = limit };
        }
        else
        {
            // Uses the same prefix-then-substring ranking as the product-key lookup.
            var qLike = "%" + EscLike(q.Trim()) + "%";
            sql = "SELECT TOP (@lim) Clave AS ClaveSat" + columna + " FROM SAT_ClaveUnidad WHERE Clave LIKE @qStart ESCAPE '\\' OR Clave LIKE @qLike ESCAPE '\\' ORDER BY CASE WHEN Clave LIKE @qStart ESCAPE '\\' THEN 0 ELSE 1 END, Clave;";
            parametros = new { lim = limit, qLike, qStart = EscLike(q.Trim()) + "%" };
        }
        return (await db.QueryAsync<object>(sql, parametros)).ToList();
    }
}
