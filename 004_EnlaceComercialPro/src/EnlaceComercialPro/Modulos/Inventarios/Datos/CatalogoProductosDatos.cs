/*
 * Reads and writes products, customer-specific prices and product families in SQL Server through
 * Dapper, with every method static and taking an already open SqlConnection. The catalogue,
 * customer search and single-price reads run without a transaction, while the checks and writes
 * used when saving take a SqlTransaction so they commit or roll back together.
 * GuardarPrecioClienteAsync takes the habia flag from PrecioClienteActualAsync, so that read has
 * to run first on the same transaction. For products, AsegurarFamiliaAsync, PrevioAsync and
 * ClaveUsadaAsync supply the checks before ActualizarAsync or InsertarAsync writes the row.
 * Decimal prices and tax percentages are converted to double before they are sent.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

using Microsoft.Data.SqlClient;
using Dapper;

/// <summary>
/// Capa de acceso a datos de los productos: catálogo, precios
/// preferenciales por cliente y guardado de productos. Todo es un método
/// estático que recibe la conexión; los queries se reutilizan en varios
/// endpoints y no hay razón para replicarlos en cada controlador.
/// </summary>
public static class CatalogoProductosDatos
{
    // =========================================================================
    // Catálogo de productos y precios
    // =========================================================================

    /// <summary>Catálogo completo de productos / inventario.</summary>
    public static Task<IEnumerable<dynamic>> ListaAsync(
        SqlConnection db) =>
        db.QueryAsync<dynamic>(
            """
            SELECT ID        AS productId,
                   FAMILY_ID AS familyId,
                   CODE      AS code,
                   VOU_TYPE  AS type,
                   NAME      AS name,
                   PRICE     AS price,
                   CLAVE_SAT AS claveSat,
                   T_TYPE    AS taxTypeId,
                   T_PORC    AS taxPerc,
                   DISPONIBLE AS disponible,
                   vtaNeg      AS ventaNegativo
            FROM   dll_STOCKS
            ORDER BY NAME
            """);

    /// <summary>Precios preferenciales de un producto por cliente.</summary>
    public static Task<IEnumerable<dynamic>> PreciosClienteAsync(
        SqlConnection db, long productId) =>
        db.QueryAsync<dynamic>(
            """
            SELECT H.vou_distId AS customerId,
                   H.Name       AS customerName,
                   CH.PRECIO    AS precio
            FROM   dll_CUSTOMER_MANY CH
                   INNER JOIN dll_CUSTOMER H ON H.vouid = CH.CUSTOMER_ID
            WHERE  CH.ID_STOCK = @productId
            ORDER  BY H.Name
            """,
            new { productId });

    /// <summary>Clientes que coinciden con el patrón de búsqueda (máx 20).</summary>
    public static Task<IEnumerable<dynamic>> BuscarClientesAsync(
        SqlConnection db, string patron) =>
        db.QueryAsync<dynamic>(
            """
            SELECT TOP 20
                   H.vou_distId AS customerId,
                   H.Name       AS customerName
            FROM   dll_CUSTOMER H
            WHERE  H.Name LIKE @like
            ORDER  BY H.Name
            """,
            new { like = patron });

    // =========================================================================
    // Precios preferenciales por cliente
    // =========================================================================

    /// <summary>Clave del producto (columna <c>CODE</c>), para la bitácora.</summary>
    public static Task<string?> ClaveProductoAsync(
        SqlConnection db, long productId) =>
        db.QueryFirstOrDefaultAsync<string?>(
            "SELECT CODE FROM dll_STOCKS WHERE ID = @productId",
            new { productId });

    /// <summary>El cliente existe y no está borrado.</summary>
    public static Task<int> ClienteVivoAsync(
        SqlConnection db, long customerId, SqlTransaction tx) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM dll_CUSTOMER WHERE vouid = @cid AND ISNULL(del, 0) = 0",
            new { cid = customerId }, tx);

    /// <summary>Precio previo del cliente y si existía la fila.</summary>
    public static async Task<(double? Precio, bool Habia)> PrecioClienteActualAsync(
        SqlConnection db, long productId, long customerId, SqlTransaction tx)
    {
        // The result is null both when no row matches and when the matching row's PRECIO is NULL,
        // so this value alone cannot show whether the row exists.
        var precioPrevio = await db.QueryFirstOrDefaultAsync<double?>(
            "SELECT PRECIO FROM dll_CUSTOMER_MANY WHERE ID_STOCK = @productId AND CUSTOMER_ID = @cid",
            new { productId, cid = customerId }, tx);
        // A separate COUNT settles whether the row exists: habia is true for one or more matching
        // rows, even when precioPrevio came back null. Both reads run inside tx, the same
        // transaction as the write that follows.
        var habia = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM dll_CUSTOMER_MANY WHERE ID_STOCK = @productId AND CUSTOMER_ID = @cid",
            new { productId, cid = customerId }, tx) > 0;
        // For example, a stored NULL price gives (null, true), and a missing row gives (null,
        // false).
        return (precioPrevio, habia);
    }

    /// <summary>UPDATE o INSERT del precio preferencial por cliente.</summary>
    public static Task<int> GuardarPrecioClienteAsync(
        SqlConnection db, long productId, long customerId, decimal precio, bool habia, SqlTransaction tx)
    {
        // With habia true every row for this product and customer gets the new price, and the
        // returned count is the number of rows changed. The decimal goes to SQL as a double, so
        // 19.99m is sent as the double 19.99.
        if (habia)
            return db.ExecuteAsync(
                """
                UPDATE dll_CUSTOMER_MANY SET PRECIO = @precio
                WHERE ID_STOCK = @productId AND CUSTOMER_ID = @cid
                """,
                new { precio = (double)precio, productId, cid = customerId }, tx);

        // Nothing here checks for an existing row; choosing INSERT rests only on habia, so a stale
        // false flag would add a second row for the same product and customer.
        return db.ExecuteAsync(
            """
            INSERT INTO dll_CUSTOMER_MANY (ID_STOCK, CUSTOMER_ID, PRECIO)
            VALUES (@productId, @cid, @precio)
            """,
            new { precio = (double)precio, productId, cid = customerId }, tx);
    }

    /// <summary>Precio preferencial de un cliente para un producto.</summary>
    public static Task<double?> PrecioClienteAsync(
        SqlConnection db, long productId, long customerId) =>
        db.QueryFirstOrDefaultAsync<double?>(
            "SELECT PRECIO FROM dll_CUSTOMER_MANY WHERE ID_STOCK = @productId AND CUSTOMER_ID = @customerId",
            new { productId, customerId });

    /// <summary>Borra un precio preferencial.</summary>
    public static Task<int> EliminarPrecioClienteAsync(SqlConnection db, long productId, long customerId) =>
        db.ExecuteAsync(
            "DELETE FROM dll_CUSTOMER_MANY WHERE ID_STOCK = @productId AND CUSTOMER_ID = @customerId",
            new { productId, customerId });

    // =========================================================================
    // Productos — Guardar
    // =========================================================================

    /// <summary>el nombre (columna <c>NAME</c>) de una familia dado su ID.</summary>
    public static Task<string?> NombreFamiliaPorIdAsync(
        SqlConnection db, long famId, string literal, SqlTransaction tx) =>
        db.QueryFirstOrDefaultAsync<string?>(
            "SELECT NAME FROM dll_FAMIlIES WHERE ID = @famId AND vou_type = @lit",
            new { famId, lit = literal }, tx);

    /// <summary>
    /// Busca la familia por nombre (columna <c>NAME</c>), y si no existe la
    /// crea.
    /// </summary>
    public static async Task AsegurarFamiliaAsync(
        SqlConnection db, string familia, SqlTransaction tx)
    {
        // Only families whose vou_type is the literal 'FAM' count, so a row with the same NAME
        // under another vou_type does not stop a new one from being inserted.
        var existe = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM dll_FAMIlIES WHERE NAME = @familia AND vou_type = 'FAM'",
            new { familia }, tx);

        // The insert happens only when the count is zero. With one or more matches nothing is
        // written, and no ID is returned, so callers that need the family ID must look it up
        // separately.
        if (existe == 0)
            await db.ExecuteAsync(
                "INSERT INTO dll_FAMIlIES (NAME, vou_type) VALUES (@familia, 'FAM')",
                new { familia }, tx);
    }

    /// <summary>Estado actual del producto antes de modificarlo.</summary>
    public static Task<Modelos.ProductoGuardarPrevio?> PrevioAsync(
        SqlConnection db, long productId, SqlTransaction tx) =>
        db.QueryFirstOrDefaultAsync<Modelos.ProductoGuardarPrevio?>(
            "SELECT CODE AS Code, NAME AS Name FROM dll_STOCKS WHERE ID = @productIdReq",
            new { productIdReq = productId }, tx);

    /// <summary>
    /// ¿La clave ya la usa algún producto?
    /// Excluye uno concreto cuando se trata de una edición.
    /// </summary>
    public static async Task<bool> ClaveUsadaAsync(
        SqlConnection db, string codigo, long? excepto, SqlTransaction tx)
    {
        // With excepto set (an edit), the product's own row is left out, so keeping its current
        // code is not reported as taken. For example, product 42 saved again with its code "A1"
        // counts only other rows with "A1", gets 0 and returns false.
        if (excepto.HasValue)
        {
            // The DEL = 1 OR DEL = 0 filter counts both deleted and live products, so a code used
            // by a deleted product still counts as taken. Rows whose DEL is NULL or has any other
            // value are not counted.
            var usada = await db.ExecuteScalarAsync<int>(
                """
                SELECT COUNT(*) FROM dll_STOCKS
                WHERE CODE = @codigo AND (DEL = 1 OR DEL = 0) AND ID <> @productIdReq
                """,
                new { codigo, productIdReq = excepto.Value }, tx);
            // Any count above zero, including duplicates already in the table, means the code is
            // in use.
            return usada > 0;
        }

        // Without excepto (a new product), every row with this code is counted under the same DEL
        // filter.
        var existe = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM dll_STOCKS WHERE CODE = @codigo AND (DEL = 1 OR DEL = 0)",
            new { codigo }, tx);
        // As in the edit branch, the result is true for one or more matching rows and false only
        // for a count of zero.
        return existe > 0;
    }

    /// <summary>Actualiza los datos del producto. Devuelve los registros tocados.</summary>
    public static Task<int> ActualizarAsync(
        SqlConnection db, long productId, Modelos.ProductoCapturado p,
        string codigo, string familia, string claveUnidad,
        long? taxTypeId, decimal? taxPerc, SqlTransaction tx) =>
        db.ExecuteAsync(
            """
            UPDATE dll_STOCKS
               SET CODE       = @codigo,
                   NAME       = @nombre,
                   PRICE      = @precio,
                   FAMILY_ID  = @familia,
                   CLAVE_SAT  = @claveSat,
                   T_OPER     = @claveUnidad,
                   DISPONIBLE = @disponible,
                   vtaNeg     = @ventaNeg,
                   T_TYPE     = @taxTypeId,
                   T_PORC     = @taxPerc
             WHERE ID = @productIdReq
            """,
            new
            {
                codigo,
                nombre           = p.Nombre,
                precio           = (double)p.Precio,
                familia,
                claveSat         = p.ClaveSat,
                claveUnidad,
                disponible       = p.Disponible,
                ventaNeg         = p.VentaNegativo,
                taxTypeId,
                taxPerc = taxPerc.HasValue ? (double?)taxPerc.Value : null,
                productIdReq     = productId,
            }, tx);

    /// <summary>Inserta un producto nuevo y devuelve su <c>ID</c> recién creado.</summary>
    public static Task<long> InsertarAsync(
        SqlConnection db, Modelos.ProductoCapturado p, string familia,
        string claveUnidad, string unidad, long taxTypeId, decimal taxPerc,
        bool esServicio, SqlTransaction tx) =>
        db.ExecuteScalarAsync<long>(
            """
            INSERT INTO dll_STOCKS (
                CODE, NAME, FAMILY_ID,
                VOU_TYPE, PRICE, M_I,
                CLAVE_SAT, T_OPER,
                ID_CATAFALCO,
                DISPONIBLE, vtaNeg,
                T_TYPE, T_PORC
            )
            OUTPUT INSERTED.ID
            VALUES (
                @codigo, @nombre, @familia,
                @tipo, @precio, @unidad,
                @claveSat, @claveUnidad,
                1,
                @disponible, @ventaNeg,
                @taxTypeId, @taxPerc
            );
            """,
            new
            {
                codigo = p.Codigo, nombre = p.Nombre,
                familia, unidad,
                tipo = p.Tipo,
                precio = (double)p.Precio,
                claveSat = p.ClaveSat,
                claveUnidad,
                disponible = p.Disponible, ventaNeg = p.VentaNegativo,
                esServicio, taxTypeId, taxPerc = (double)taxPerc,
            }, tx);
}
