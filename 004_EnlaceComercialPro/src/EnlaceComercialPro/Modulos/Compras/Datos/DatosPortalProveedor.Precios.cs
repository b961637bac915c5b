/*
 * Reads one supplier's active price catalog and records its price-update submissions.
 * MisPreciosAsync lists catalog rows from CTT_CO with cost, list price, stock, VAT and average
 * price, optionally filtered by text. ProductosDelProveedorAsync instead reads
 * Productos.prBusinessEntityId, so its id set can differ from the catalog list. CrearEnvioAsync
 * inserts a 'Pendiente' header and returns its SCOPE_IDENTITY Id, which is then passed to
 * AgregarRenglonEnvioAsync for each line. All these writes run on the caller's transaction, so
 * header and lines commit or roll back together.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>Acceso a BD del módulo de actualización de precios del portal del proveedor.</summary>
public static class PortalProveedorPreciosDatos
{
    /// <summary>Catálogo de precios del proveedor (CTT_CO) con producto, unidad y precios. Filtro opcional por identificador/nombre/clave/código de barras.</summary>
    public static async Task<List<dynamic>> MisPreciosAsync(IDbConnection db, long supplierId, string? q)
    {
        // TRY_CONVERT gives NULL instead of an error for non-numeric text, so 'tornillo' can only
        // match the LIKE clauses, while '42' matches product 42 exactly or any field containing
        // 42.
        var busqueda = string.IsNullOrWhiteSpace(q) ? "" : @" AND (p.prID_Productos=TRY_CONVERT(BIGINT,@q) OR p.prProducto LIKE '%'+@q+'%' OR p.prCveProducto LIKE '%'+@q+'%' OR p.prNomProductoCompleto LIKE '%'+@q+'%' OR p.prProdCap LIKE '%'+@q+'%' OR p.prCodigoBarras LIKE '%'+@q+'%')";
        // Only active catalog rows of active products of kind 0 or 1 are listed. COLLATE
        // DATABASE_DEFAULT puts both sides of the unit comparison on one collation, and with
        // default settings a missing unit makes the whole Unidad text NULL, since concatenating
        // NULL yields NULL.
        return (await db.QueryAsync<dynamic>($@"SELECT p.prID_Productos AS ProductoId, p.prProducto AS Nombre, p.prCveProducto AS Clave, cco.CCO_SuSubtotal AS ValorCosto, p.prPrecioVenta AS PrecioLista, cco.CCO_Existencia AS Existencia, ISNULL(cco.CCO_IVA,0) AS IVA, u.ai_des+N' - '+cco.[CCO_Unidad] AS Unidad, cco.CCO_PrecioPromedio AS PrecioPromedio, CONVERT(nvarchar(10),cco.CCO_FechaUltCompra,120) AS PrecioPromedioFecha
            FROM dbo.Productos p
            JOIN dbo.CTT_CO cco ON cco.CCO_ArticuloID=p.prID_Productos
            LEFT JOIN dbo.MD_ArticuloInventario u ON u.ID=cco.CCO_Unidad COLLATE DATABASE_DEFAULT
            WHERE cco.CCO_BusinessEntityId=@supplierId AND cco.CCO_Activo=1 AND p.prActivo=1 AND p.prProductoServicio IN (0,1) {busqueda}
            ORDER BY Nombre", new { supplierId, q = q ?? "" })).ToList();
    }

    /// <summary>IDs de los productos ligados al proveedor.</summary>
    public static async Task<HashSet<long>> ProductosDelProveedorAsync(IDbConnection db, long supplierId) =>
        (await db.QueryAsync<long>(@"SELECT prID_Productos FROM dbo.Productos WHERE prBusinessEntityId=@supplierId", new { supplierId })).ToHashSet();

    /// <summary>Crea la cabecera del envío dentro de la transacción <paramref name="tx"/> y devuelve su Id.</summary>
    public static Task<long> CrearEnvioAsync(IDbConnection db, IDbTransaction tx, long be, string? nota, string? usuario) =>
        db.ExecuteScalarAsync<long>(@"INSERT INTO dbo.Portal_ProveedorActualizacionesPrecio (BeId,Nota,Estado,CreatedBy) VALUES (@be,@nota,N'Pendiente',@usuario); SELECT SCOPE_IDENTITY();", new { be, nota, usuario }, tx);

    /// <summary>Agrega una línea al envío dentro de la transacción <paramref name="tx"/>.</summary>
    public static Task<int> AgregarRenglonEnvioAsync(IDbConnection db, IDbTransaction tx, long submitId, long pid, double nuevo, double? prev, string? vig,
        string? unidad, double? minimo, string? moneda, string? refProv) =>
        db.ExecuteAsync(@"INSERT INTO dbo.Portal_ProveedorActualizacionesPrecioItem (SubmitId,ProductoId,PrecioNuevoPortal,PrecioAnteriorPortal,FechaVigencia,Unidad,PrecioMinimo,Moneda,RefProveedor)
            VALUES (@submitId,@pid,@nuevo,@prev,@vig,@unidad,@minimo,@moneda,@ref)", new { submitId, pid, nuevo, prev, vig, unidad, minimo, moneda, @ref = refProv }, tx);
}
