/*
 * Reads and writes supplier purchase prices through Dapper on a connection the caller supplies.
 * The lookup methods turn a provider id or a product code into numeric ids, returning 0 when
 * nothing matches, and the price methods then take those ids. A price is saved through the upsert
 * procedure. The Meta/Hist methods then record unit, minimum order, currency and user, and add a
 * history row inside one server-side transaction. The Tx variants take the caller's transaction so
 * they can run alongside the price upsert, and the listing methods return dynamic rows joined from
 * products, brands and supplier prices.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// ACCESO A DATOS DE PRECIOS DE COMPRA POR PROVEEDOR
/// ----------------------------------------------------
/// Encapsula las consultas, inserts y updates de precios de compra
/// por proveedor para módulos de compras.
/// </summary>
public static class ComprasPreciosDatos
{
    /// <summary>
    /// Obtiene supplierId (Clientes_Proveedores.Id_Cte) por Proveedor.Id (ProveedorId).
    /// </summary>
    public static async Task<long> SupplierIdAsync(IDbConnection db, long proveedorId)
    {
        // The given id is matched against Id_CteProv and the Id_Cte column is returned, so the two
        // ids are not the same value.
        const string sql = @"SELECT Id_Cte FROM dbo.Clientes_Proveedores WHERE Id_CteProv = @ProveedorId";
        var supplierId = await db.QueryFirstOrDefaultAsync<long?>(sql, new { proveedorId });
        // A missing row gives null from the nullable query, which becomes 0, so callers must treat
        // 0 as not found rather than as a real id.
        return supplierId ?? 0;
    }

    /// <summary>
    /// Obtiene el precio actual de un producto por supplierId (Clientes_Proveedores.Id_Cte).
    /// Si tx es not null, usa la transacción.
    /// </summary>
    public static async Task<double?> CostoActualAsync(IDbConnection db, long productoId, long supplierId, IDbTransaction? tx = null)
    {
        const string sql = @"
SELECT PrecioActual
FROM dbo.Clientes_Proveedores_Productos
WHERE Id_Prod = @ProductoId AND Id_CteProv = @SupplierId";

        // Returns null both when the product has no price row for this supplier and when
        // PrecioActual itself is null. Passing tx lets the read see uncommitted changes made
        // earlier in the same transaction.
        return await db.QueryFirstOrDefaultAsync<double?>(sql, new { productoId, supplierId }, transaction: tx);
    }

    /// <summary>
    /// Obtiene productoId por clave de producto.
    /// </summary>
    public static async Task<long> ProductoIdPorClaveAsync(IDbConnection db, string clave)
    {
        const string sql = @"SELECT ID_Prod FROM dbo.Productos WHERE ClaveProducto=@Clave";
        var id = await db.QueryFirstOrDefaultAsync<long?>(sql, new { clave });
        // As with the supplier lookup, 0 means no product has this code.
        return id ?? 0;
    }

    /// <summary>
    /// Inserta o actualiza el precio de compra en Clientes_Proveedores_Productos.
    /// </summary>
    public static async Task UpsertPrecioProveedorAsync(IDbConnection db, long supplierId, long productoId, double precio, string refProv)
    {
        // The current code of this supplier for the product is read first so a blank refProv can
        // keep it.
        string? refProvActual = await db.QueryFirstOrDefaultAsync<string>(
            @"SELECT ClaveProductoProveedor FROM dbo.Clientes_Proveedores_Productos
              WHERE Id_Prod=@ProductoId AND Id_CteProv=@SupplierId",
            new { productoId, supplierId });

        // For example, refProv "  " with a stored code "AB-1" sends "AB-1". With nothing stored it
        // sends "". Any non-blank refProv is sent as given.
        string refFinal = string.IsNullOrWhiteSpace(refProv) ? (refProvActual ?? "") : refProv;
        // This flag tells the procedure whether a new supplier code was actually supplied (1) or
        // only carried over (0).
        int hasRef = string.IsNullOrWhiteSpace(refProv) ? 0 : 1;

        // The insert-or-update decision is made inside the stored procedure, and parameters are
        // passed by position in the order it declares.
        await db.ExecuteAsync(
            @"EXEC dbo.sp_Prod_UpsertPrecioProveedor @ProductoId,@SupplierId,@Precio,@RefFinal,@HasRef",
            new { productoId, supplierId, precio, refFinal, hasRef }
        );
    }
    /// <summary>
    /// Inserta o actualiza el precio de compra en Clientes_Proveedores_Productos usando transacción.
    /// </summary>
    public static async Task UpsertPrecioProveedorTxAsync(
        IDbConnection db,
        IDbTransaction tx,
        long supplierId,
        long productoId,
        decimal precio,
        string? refProv)
    {
        // This is the same carry-over lookup as the non-transactional version, but it runs on tx
        // so it reads within the caller's transaction.
        string? refProvActual = await db.QueryFirstOrDefaultAsync<string>(
            @"SELECT ClaveProductoProveedor FROM dbo.Clientes_Proveedores_Productos
              WHERE Id_Prod=@ProductoId AND Id_CteProv=@SupplierId",
            new { productoId, supplierId },
            tx);

        // This is the same rule as above: a blank or null refProv keeps the stored code, or ""
        // when none is stored.
        string refFinal = string.IsNullOrWhiteSpace(refProv) ? (refProvActual ?? "") : refProv;
        int hasRef = string.IsNullOrWhiteSpace(refProv) ? 0 : 1;

        // The price goes in as decimal here rather than double, and the call is enlisted in tx so
        // a caller rollback also undoes it.
        await db.ExecuteAsync(
            @"EXEC dbo.sp_Prod_UpsertPrecioProveedor @ProductoId,@SupplierId,@Precio,@RefFinal,@HasRef",
            new { productoId, supplierId, precio, refFinal, hasRef },
            transaction: tx
        );
    }


    /// <summary>
    /// Elimina el precio de compra de un producto para un proveedor.
    /// </summary>
    public static Task<int> EliminarPrecioProveedorAsync(IDbConnection db, long productoId, long supplierId)
        => db.ExecuteAsync(@"DELETE FROM dbo.Clientes_Proveedores_Productos WHERE Id_Prod=@ProductoId AND Id_CteProv=@SupplierId", new { productoId, supplierId });

    // ----------- MÉTODOS PARA META/HIST -----------

    /// <summary>
    /// Upsert en Clientes_Proveedores_Productos_Meta e inserta en Clientes_Proveedores_Productos_Hist.
    /// </summary>
    public static async Task<int> UpsertMetaYHistAsync(
        IDbConnection db,
        long supplierId,
        long productoId,
        double precio,
        double? precioPrev,
        DateTime? vig,
        string unidad,
        double? minimo,
        string mon,
        string org,
        string usuario)
    {
        // The Meta row is keyed by product and supplier. Unit is cut to 10 characters and
        // uppercased, so "pieza grande" becomes "PIEZA GRAN". Currency is cut to 3 and uppercased,
        // and a blank currency becomes NULL. User is cut to 100. The Hist insert stores the raw
        // unit and currency, and a failure in either statement rolls both back and rethrows.
        const string sql = @"
SET NOCOUNT ON;

BEGIN TRY
    BEGIN TRAN;

    ---------------------------------------------------------
    -- META (merge)
    ---------------------------------------------------------
    MERGE dbo.Clientes_Proveedores_Productos_Meta AS T
    USING (
        SELECT @ProductoId AS Id_Prod,
               @SupplierId AS Id_CteProv,
               @Vig AS VigenciaUltCambio,
               UPPER(LEFT(@Unidad,10)) AS UnidadCompra,
               @Minimo AS CantidadMinima,
               NULLIF(UPPER(LEFT(@Mon,3)),'') AS Moneda,
               LEFT(@Usuario,100) AS UsuarioUltCambio
    ) AS S
    ON (T.Id_Prod = S.Id_Prod AND T.Id_CteProv = S.Id_CteProv)
    WHEN MATCHED THEN
        UPDATE SET
            VigenciaUltCambio = S.VigenciaUltCambio,
            UnidadCompra = S.UnidadCompra,
            CantidadMinima = S.CantidadMinima,
            Moneda = S.Moneda,
            UsuarioUltCambio = S.UsuarioUltCambio
    WHEN NOT MATCHED THEN
        INSERT (Id_Prod, Id_CteProv, VigenciaUltCambio, UnidadCompra, CantidadMinima, Moneda, UsuarioUltCambio)
        VALUES (S.Id_Prod, S.Id_CteProv, S.VigenciaUltCambio, S.UnidadCompra, S.CantidadMinima, S.Moneda, S.UsuarioUltCambio);

    ---------------------------------------------------------
    -- HIST (siempre registrar el nuevo precio)
    ---------------------------------------------------------
    INSERT INTO dbo.Clientes_Proveedores_Productos_Hist
    (Id_Prod, Id_CteProv, Precio, PrecioPrev, Vigencia, UnidadCompra, CantidadMinima, Moneda, Origen, Usuario)
    VALUES
    (@ProductoId, @SupplierId, @Precio, @PrecioPrev, @Vig, @Unidad, @Minimo, @Mon, @Org, @Usuario);

    COMMIT;
END TRY
BEGIN CATCH
    ROLLBACK;
    THROW;
END CATCH;
";
        // No connection transaction is passed, so the batch's own BEGIN TRAN is the only
        // transaction around the Meta and Hist writes.
        return await db.ExecuteAsync(sql, new
        {
            productoId,
            supplierId,
            vig,
            unidad,
            minimo,
            mon,
            usuario,
            precio,
            precioPrev,
            org
        });
    }

    // ----------- MÉTODOS PARA TX -----------

    /// <summary>
    /// Upsert en Clientes_Proveedores_Productos_Meta y inserta en Clientes_Proveedores_Productos_Hist usando transacción.
    /// </summary>
    public static async Task<int> UpsertMetaYHistTxAsync(
        IDbConnection db,
        IDbTransaction tx,
        long supplierId,
        long productoId,
        decimal precio,
        double? precioPrev,
        DateTime? vig,
        string unidad,
        decimal? minimo,
        string mon,
        string? origen,
        string? usuario)
    {
        // This uses the same MERGE and history insert as UpsertMetaYHistAsync, with the minimum as
        // decimal and the origin taken from origen. The batch opens its own BEGIN TRAN even though
        // it runs inside the caller's tx.
        const string sql = @"
SET NOCOUNT ON;

BEGIN TRY
    BEGIN TRAN;

    ---------------------------------------------------------
    -- META (idempotente)
    ---------------------------------------------------------
    MERGE dbo.Clientes_Proveedores_Productos_Meta AS T
    USING (
        SELECT
            @ProductoId AS Id_Prod,
            @SupplierId AS Id_CteProv,
            @Vig AS VigenciaUltCambio,
            UPPER(LEFT(@Unidad,10)) AS UnidadCompra,
            @Minimo AS CantidadMinima,
            NULLIF(UPPER(LEFT(@Mon,3)),'') AS Moneda,
            LEFT(@Usuario,100) AS UsuarioUltCambio
    ) AS S
    ON (T.Id_Prod = S.Id_Prod AND T.Id_CteProv = S.Id_CteProv)
    WHEN MATCHED THEN
        UPDATE SET
            VigenciaUltCambio = S.VigenciaUltCambio,
            UnidadCompra      = S.UnidadCompra,
            CantidadMinima    = S.CantidadMinima,
            Moneda            = S.Moneda,
            UsuarioUltCambio  = S.UsuarioUltCambio
    WHEN NOT MATCHED THEN
        INSERT (Id_Prod, Id_CteProv, VigenciaUltCambio, UnidadCompra, CantidadMinima, Moneda, UsuarioUltCambio)
        VALUES (S.Id_Prod, S.Id_CteProv, S.VigenciaUltCambio, S.UnidadCompra, S.CantidadMinima, S.Moneda, S.UsuarioUltCambio);

    ---------------------------------------------------------
    -- HIST (siempre registrar el nuevo precio en la transacción)
    ---------------------------------------------------------
    INSERT INTO dbo.Clientes_Proveedores_Productos_Hist
        (Id_Prod, Id_CteProv, Precio, PrecioPrev, Vigencia, UnidadCompra, CantidadMinima, Moneda, Origen, Usuario)
    VALUES
        (@ProductoId, @SupplierId, @Precio, @PrecioPrev, @Vig, @Unidad, @Minimo, @Mon, @Origen, @Usuario);

    COMMIT;
END TRY
BEGIN CATCH
    ROLLBACK;
    THROW;
END CATCH;
";
        // The command must carry tx because a connection with an open transaction rejects commands
        // that are not enlisted in it.
        return await db.ExecuteAsync(
            sql, 
            new
            {
                productoId,
                supplierId,
                vig,
                unidad,
                minimo,
                mon,
                usuario,
                precio,
                precioPrev,
                origen
            },
            transaction: tx
        );
    }

    /// <summary>
    /// Verifica si existen las tablas Clientes_Proveedores_Productos_Meta y Clientes_Proveedores_Productos_Hist
    /// </summary>
    public static async Task<bool> TablasMetaHistAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        // The second IF is nested in the first, so SELECT 1 runs only when both tables exist. When
        // Hist is missing the ELSE gives 0. When Meta is missing, no row is selected at all.
        const string sql = @"
IF OBJECT_ID('dbo.Clientes_Proveedores_Productos_Meta','U') IS NOT NULL
IF OBJECT_ID('dbo.Clientes_Proveedores_Productos_Hist','U') IS NOT NULL
    SELECT 1
ELSE
    SELECT 0";
        // The result is true only when the batch yields 1. Any other outcome, including no row,
        // reads as false.
        return await db.ExecuteScalarAsync<int>(sql, transaction: tx) == 1;
    }

    /// <summary>
    /// Marca en Meta si el precio es Preferido
    /// </summary>
    public static Task<int> MarcarPreferidoAsync(
        IDbConnection db,
        long productoId,
        long supplierId,
        string usuario)
    {
        // This tries the UPDATE first and inserts a Meta row only when no row exists for the pair,
        // so repeated calls leave a single row with Flag '1' and today's date. Other suppliers'
        // flags for the same product are not touched.
        const string sql = @"
UPDATE dbo.Clientes_Proveedores_Productos_Meta
SET Flag = '1',
    UsuarioUltCambio = LEFT(@Usuario,100),
    VigenciaUltCambio = CAST(GETDATE() AS DATE)
WHERE Id_Prod = @ProductoId AND Id_CteProv = @SupplierId;

IF @@ROWCOUNT=0
INSERT INTO dbo.Clientes_Proveedores_Productos_Meta
(Id_Prod,Id_CteProv,VigenciaUltCambio,Flag,UsuarioUltCambio)
VALUES(@ProductoId,@SupplierId,CAST(GETDATE() AS DATE),'1',LEFT(@Usuario,100));
";
        // The count returned covers the UPDATE and, when it matched nothing, the INSERT.
        return db.ExecuteAsync(sql, new { productoId, supplierId, usuario });
    }

    /// <summary>
    /// Catálogo de precios: lista de productos con su precio por proveedor, filtrado opcionalmente por texto.
    /// </summary>
    public static async Task<List<dynamic>> CatalogoPreciosAsync(IDbConnection db, string q)
    {
        // The filter is fixed SQL text. The user text goes only through the @q parameter, so it
        // matches code or description as a substring.
        var where = string.IsNullOrWhiteSpace(q) ? "" : "AND (p.ClaveProducto LIKE '%'+@q+'%' OR p.Descripcion LIKE '%'+@q+'%')";
        // The LEFT JOINs keep active products that have no price, with Precio and supplier columns
        // null. A product with several supplier prices appears once per price row. ProveedorId
        // comes from the Supplier table, so it is null when that table has no matching row, and a
        // blank supplier name becomes NULL.
        var sql = $@"
SELECT 
  p.ID_Prod,
  p.ClaveProducto,
  p.Descripcion AS ProductoNombre,
  m.ID_Marca AS MarcaId,
  m.Nombre AS Marca,
  s.Id_CteProv AS ProveedorId,
  CASE WHEN LTRIM(RTRIM(cp.Proveedor))='' THEN NULL ELSE cp.Proveedor END AS Proveedor,
  pp.PrecioActual AS Precio,
  pp.UltimaActualizacion AS UltimaActualizacion
FROM dbo.Productos p
LEFT JOIN dbo.Marcas m ON m.ID_Marca = p.ID_Marca
LEFT JOIN dbo.Clientes_Proveedores_Productos pp ON pp.Id_Prod = p.ID_Prod
LEFT JOIN dbo.Clientes_Proveedores cp ON cp.Id_CteProv = pp.Id_CteProv
LEFT JOIN dbo.Clientes_Proveedores_Productos_Supplier s ON s.Id_Prod = p.ID_Prod AND s.Id_CteProv = pp.Id_CteProv
WHERE p.Activo = 1
  {where}
ORDER BY p.ClaveProducto
";
        // @q is always bound, even when the filter is empty, and a null q is sent as "".
        return (await db.QueryAsync<dynamic>(sql, new { q = q ?? "" })).ToList();
    }

    /// <summary>
    /// Historial de precios filtrado por producto y proveedor, usando Clientes_Proveedores_Productos_Hist.
    /// </summary>
    public static async Task<List<dynamic>> HistorialAsync(IDbConnection db, long productoId, long supplierId)
    {
        const string sql = @"
SELECT ID_Hist, Id_Prod, Id_CteProv, Precio, PrecioPrev, ts, Origen, Usuario
FROM dbo.Clientes_Proveedores_Productos_Hist
WHERE Id_Prod=@ProductoId AND Id_CteProv=@SupplierId
ORDER BY ts DESC";
        // Rows come newest first by ts. A pair with no history gives an empty list.
        var rows = await db.QueryAsync<dynamic>(sql, new { productoId, supplierId });
        return rows.ToList();
    }

    /// <summary>
    /// Lista de precios por proveedor: filtra productos y precios para proveedor dado, opcionalmente con búsqueda.
    /// </summary>
    public static async Task<List<dynamic>> ListaPreciosProveedorAsync(IDbConnection db, long proveedorId, string q)
    {
        // This is the same optional substring filter on code or description as in the catalog.
        var where = string.IsNullOrWhiteSpace(q) ? "" : "AND (p.ClaveProducto LIKE '%'+@q+'%' OR p.Descripcion LIKE '%'+@q+'%')";
        // The inner join keeps only products that have a price row for this supplier. proveedorId
        // is compared with pp.Id_CteProv, the same column that CostoActualAsync matches with
        // supplierId. Unlike the catalog, products are not filtered on Activo.
        var sql = $@"
SELECT 
  p.ID_Prod,
  p.ClaveProducto,
  p.Descripcion AS ProductoNombre,
  m.ID_Marca AS MarcaId,
  m.Nombre AS Marca,
  pp.Id_CteProv AS ProveedorId,
  CASE WHEN LTRIM(RTRIM(cp.Proveedor))='' THEN NULL ELSE cp.Proveedor END AS Proveedor,
  pp.PrecioActual AS Precio,
  pp.UltimaActualizacion AS UltimaActualizacion
FROM dbo.Productos p
JOIN dbo.Clientes_Proveedores_Productos pp ON pp.Id_Prod = p.ID_Prod
LEFT JOIN dbo.Marcas m ON m.ID_Marca = p.ID_Marca
LEFT JOIN dbo.Clientes_Proveedores cp ON cp.Id_CteProv = pp.Id_CteProv
WHERE pp.Id_CteProv = @ProveedorId
  {where}
ORDER BY p.ClaveProducto
";
        // A null q is sent as "" so the parameter always has a value.
        var rows = await db.QueryAsync<dynamic>(sql, new { proveedorId, q = q ?? "" });
        return rows.ToList();
    }

    /// <summary>
    /// Exportar precios de proveedor: lista completa de precios por proveedor.
    /// </summary>
    public static async Task<List<dynamic>> ExportarPreciosProveedorAsync(IDbConnection db, long proveedorId)
    {
        // The rows and their columns come from the table-valued function
        // dbo.sp_Prod_PreciosPorProveedor, and no further search filter is applied.
        const string sql = @"SELECT * FROM dbo.sp_Prod_PreciosPorProveedor(@ProveedorId);";
        var rows = await db.QueryAsync<dynamic>(sql, new { proveedorId });
        return rows.ToList();
    }
}
