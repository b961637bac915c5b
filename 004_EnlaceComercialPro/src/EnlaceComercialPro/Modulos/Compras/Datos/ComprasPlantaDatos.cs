/*
 * Runs parameterised Dapper queries over a caller-supplied IDbConnection for the purchasing
 * module. Purchase orders point to a catalogue plant through planta_id and to a depot through
 * depot_id, while the sucursales table provides buying clients, depots and the 'PLT' plant
 * branches. Lookups return dynamic rows capped by TOP and ordered by name, and writes return the
 * affected-row count. Plant links use MERGE to create or update the catalogue row, then repoint
 * the order in the same batch.
 */
using Dapper;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// Consultas de plantas, almacenes y sucursales del módulo de compras: liga las OC a su planta
/// y almacén, alimenta los buscadores de plantas, clientes y almacenes, mantiene las plantas de la
/// tabla sucursales y resume el gasto por planta.
/// </summary>
public static class ComprasPlantaDatos
{
    // Fija el almacén (depot_id) de una OC.
    public static async Task<int> FijarAlmacenOcAsync(IDbConnection db, long depotId, long ocId)
    {
        // The depot id is written as given, and the result is 0 when no order has that id.
        // AlmacenVivoAsync is the separate read-only check that the depot exists.
        const string sql = @"UPDATE orden_compra SET depot_id = @d WHERE id = @oc";

        return await db.ExecuteAsync(sql, new { d = depotId, oc = ocId });
    }

    public static async Task<dynamic?> PlantaAsync(IDbConnection db, int idPlanta)
    {
        // Returns null both for an unknown id and for an inactive plant, and exposes
        // mx_jalvirex_code as code.
        const string sql = @"
                    SELECT c.id, c.mx_jalvirex_code AS code, c.nombre AS name,
                           c.empresa, c.cliente_origen_id AS clienteOrigenId
                    FROM dbo.compras_cat_planta AS c
                    WHERE c.id = @idPlanta AND c.activo = 1";

        return await db.QueryFirstOrDefaultAsync(sql, new { idPlanta });
    }

    // Liga una OC a su planta, registrando también la sucursal de la planta en el catálogo.
    // SET (no IF NULL): cambiar de planta mueve el gasto.
    public static async Task<int> LigarOcPlantaSucursalAsync(IDbConnection db, long ocId, int idPlanta, string nombre,
        int? idCliente, int idSucursal, string usuario)
    {
        // MERGE keyed on the plant id. On a match a null @nombre keeps the stored name, but client
        // and branch are overwritten even with null. Otherwise an active row is inserted marked
        // 'ACTIVADO'. The order's planta_id is then set whichever branch ran.
        const string sql = @"
        MERGE dbo.compras_cat_planta AS t
        USING (SELECT @idPlanta AS id) AS s ON t.id = s.id
        WHEN MATCHED THEN UPDATE SET nombre = ISNULL(@nombre, t.nombre), cliente_origen_id = @idCliente,
            sucursal_id = @idSucursal, actualizado_en = SYSDATETIME(), actualizado_por = @by
        WHEN NOT MATCHED THEN INSERT (id, nombre, activo, cliente_origen_id, sucursal_id, creado_por, tipo_fuente, activado_en)
            VALUES (@idPlanta, @nombre, 1, @idCliente, @idSucursal, @by, 'ACTIVADO', SYSDATETIME());
        UPDATE dbo.orden_compra SET planta_id = @idPlanta WHERE id = @oc;";

        // The caller receives the affected-row count that ExecuteAsync reports for the whole
        // batch.
        return await db.ExecuteAsync(sql, new
        {
            oc = ocId, idPlanta, nombre, idCliente, idSucursal, by = usuario
        });
    }

    // Búsqueda para el buscador de plantas: la planta activa, su cliente comprador, el cliente
    // origen y la matriz de éste.
    public static async Task<System.Collections.Generic.List<dynamic>> PlantasAsync(IDbConnection db, string? search)
    {
        // Only this fixed fragment is spliced into the SQL, and the search text travels as @s. A
        // blank search drops the filter and returns the first 50 active plants by name.
        var where = string.IsNullOrWhiteSpace(search) ? "" : "AND (c.nombre LIKE '%' + @s + '%' OR c.empresa LIKE '%' + @s + '%')";
        // The LEFT JOINs keep plants that lack a branch, and deleted branches come back as null
        // names. The matriz is reached through the origin branch's mx_matriz_id, so it is null
        // whenever the origin is.
        var sql = $@"
            SELECT TOP (50) c.id, c.nombre AS name, c.empresa, c.cliente_origen_id AS clienteOrigenId,
                   c.sucursal_id AS sucursalId, s.NombreSucursal AS clienteNombre,
                   co.NombreSucursal AS origenNombre, sm.NombreSucursal AS matrizNombre,
                   sm.IdSucursal AS matrizId
            FROM dbo.compras_cat_planta AS c
            LEFT JOIN dbo.sucursales AS s  ON s.IdSucursal  = c.sucursal_id        AND s.IsEliminado  = 0
            LEFT JOIN dbo.sucursales AS co ON co.IdSucursal = c.cliente_origen_id AND co.IsEliminado = 0
            LEFT JOIN dbo.sucursales AS sm ON sm.IdSucursal = co.mx_matriz_id     AND sm.IsEliminado = 0
            WHERE c.activo = 1 {where}
            ORDER BY c.nombre;";

        // A null search is sent as an empty string, so @s is always bound.
        return (await db.QueryAsync(sql, new { s = search ?? "" })).ToList();
    }

    // Lookup de clientes compradores del buscador de plantas: sucursales no administradoras.
    // mi = matriz.
    public static async Task<System.Collections.Generic.List<dynamic>> ClientesAsync(IDbConnection db, string? q)
    {
        // Candidates are non-admin, non-deleted branches, at most 50, filtered by a name substring
        // only when q is not blank.
        var where = string.IsNullOrWhiteSpace(q) ? "" : "AND s.NombreSucursal LIKE '%' + @q + '%'";
        var sql = $@"
            SELECT TOP (50) s.IdSucursal AS id, s.NombreSucursal AS name, s.mx_matriz_id AS mi
            FROM dbo.sucursales AS s
            WHERE s.IsAdmin = 0 AND s.IsEliminado = 0 {where}
            ORDER BY s.NombreSucursal;";

        return (await db.QueryAsync(sql, new { q = q ?? "" })).ToList();
    }

    // Plantas del cliente del portal para el desplegable del pedido. Anti-IDOR: cliente = sucursales.IdCliente.
    public static async Task<System.Collections.Generic.List<dynamic>> PlantasDeClienteAsync(IDbConnection db, int clienteId)
    {
        // Only branches whose IdCliente equals clienteId are returned. Id_Direccion and Is_Default
        // are constants, and null address, email and phone become empty strings.
        const string sql = @"
            SELECT s.IdSucursal AS Id_Cliente,
                   s.NombreSucursal AS Nombre_Cliente,
                   0 AS Id_Direccion,
                   ISNULL(s.Direccion, N'') AS Direccion,
                   ISNULL(s.Email, N'') AS Email,
                   ISNULL(s.Telefono, N'') AS Telefono,
                   CAST(0 AS bit) AS Is_Default
            FROM dbo.sucursales AS s
            WHERE s.IsEliminado = 0 AND s.IdCliente = @clienteId
            ORDER BY s.NombreSucursal;";

        return (await db.QueryAsync(sql, new { clienteId })).ToList();
    }

    // ¿Existe la tabla sucursales en esta BD?
    public static async Task<bool> TablaSucursalesAsync(IDbConnection db)
    {
        // OBJECT_ID with type 'U' finds only a user table, so the query yields 1 when it exists
        // and 0 otherwise.
        const string sql = @"SELECT CASE WHEN OBJECT_ID(N'dbo.sucursales',N'U') IS NULL THEN 0 ELSE 1 END;";

        return await db.ExecuteScalarAsync<int>(sql) != 0;
    }

    // Listado de plantas; empresa = nombre del cliente comprador de la planta, con respaldo en el
    // cliente origen y en la organización.
    public static async Task<System.Collections.Generic.List<dynamic>> SucursalesAsync(IDbConnection db, string? search)
    {
        var where = string.IsNullOrWhiteSpace(search) ? "" : "AND (c.nombre LIKE '%' + @s + '%' OR c.empresa LIKE '%' + @s + '%')";
        // empresa falls back in order: buying branch, then the client's admin branch, then the
        // organisation name, then its code. For example, a plant with no branch and no admin
        // branch shows the sf_organizacion name. Unlike PlantasAsync, the origin join matches
        // IdCliente rather than IdSucursal, and the list is capped at 12 rows.
        var sql = $@"
            SELECT TOP (12) c.id, c.nombre AS name, c.mx_jalvirex_code AS empresaCode,
                   COALESCE(sClien.NombreSucursal, sOmisor.NombreSucursal, emp.nombre, emp.so_codigo) AS empresa,
                   CAST(YEAR(c.creado_en) AS int) AS anio
            FROM dbo.compras_cat_planta AS c
            LEFT JOIN dbo.sf_organizacion AS emp ON emp.so_codigo = c.mx_jalvirex_code
            LEFT JOIN dbo.sucursales AS sClien ON sClien.IdSucursal = c.sucursal_id AND sClien.IsEliminado = 0
            LEFT JOIN dbo.sucursales AS sOmisor ON sOmisor.IdCliente = c.cliente_origen_id
                AND ISNULL(sOmisor.IsAdmin,0) = 1 AND sOmisor.IsEliminado = 0
            WHERE c.activo = 1 {where}
            ORDER BY c.nombre;";

        return (await db.QueryAsync(sql, new { s = search ?? "" })).ToList();
    }

    public static async Task<System.Collections.Generic.List<dynamic>> AlmacenesAsync(IDbConnection db, string? q)
    {
        // Lists every non-deleted branch of any type, up to 100, as depot candidates.
        var where = string.IsNullOrWhiteSpace(q) ? "" : "AND NombreSucursal LIKE '%' + @q + '%'";
        var sql = $@"
            SELECT TOP (100) IdSucursal AS id, NombreSucursal AS name
            FROM dbo.sucursales
            WHERE IsEliminado = 0 {where} ORDER BY NombreSucursal;";

        return (await db.QueryAsync(sql, new { q = q ?? "" })).ToList();
    }

    // Comprobación solo-lectura de que el almacén existe.
    public static async Task<bool> AlmacenVivoAsync(IDbConnection db, long depotId)
    {
        const string sql = @"
            SELECT COUNT(*) FROM dbo.sucursales WHERE IsEliminado = 0 AND IdSucursal = @depotId;";

        // COUNT is turned into a bool, so a deleted or unknown id gives false.
        return await db.ExecuteScalarAsync<int>(sql, new { depotId }) != 0;
    }

    public static async Task<int> ActualizarSucursalAsync(IDbConnection db, int idSucursal, string nombre, long? depotId)
    {
        // RFMSincronizado resets to 0 only when the depot changes, treating a stored null as 0.
        // For example, stored 7 with new 9 gives 0, while stored 7 with new 7 is left unchanged. A
        // null @depotId makes the comparison unknown, so the flag is kept. Rows with a
        // sucursal_id, or deleted rows, are never touched.
        const string sql = @"
            UPDATE dbo.sucursales SET NombreSucursal = @nombre,
                RFMSincronizado = CASE WHEN ISNULL(rfm_depot_id,0) <> @depotId THEN 0 ELSE RFMSincronizado END,
                rfm_depot_id = @depotId
            WHERE IdSucursal = @id AND IsEliminado = 0 AND sucursal_id IS NULL;";

        return await db.ExecuteAsync(sql, new { nombre, depotId, id = idSucursal });
    }

    // Alta de una planta en sucursales con TipoSucursal 'PLT'; devuelve el IdSucursal creado.
    public static async Task<int> InsertarSucursalAsync(IDbConnection db, string nombre, long? depotId, string usuario)
    {
        // The new row has no client, IdBin 1 and is unsynced. SCOPE_IDENTITY in the same batch
        // returns its new IdSucursal.
        const string sql = @"
            INSERT INTO dbo.sucursales (NombreSucursal, IdCliente, TipoSucursal, IdBin, IsEliminado, RFMSincronizado,
                                        rfm_depot_id, CreatedAt, CreatedBy)
            VALUES (@nombre, NULL, 'PLT', 1, 0, 0, @depotId, SYSDATETIME(), @by);
            SELECT CAST(SCOPE_IDENTITY() AS int);";

        return await db.ExecuteScalarAsync<int>(sql, new { nombre, depotId, by = usuario });
    }

    // Baja lógica de una planta.
    public static async Task<int> BajaSucursalAsync(IDbConnection db, int idSucursal)
    {
        // Soft delete that also clears the sync flag. There is no IsEliminado test, so repeating
        // the call still counts the row, and rows with a sucursal_id are never touched.
        const string sql = @"UPDATE dbo.sucursales SET IsEliminado = 1, RFMSincronizado = 0
                             WHERE IdSucursal = @id AND sucursal_id IS NULL;";

        return await db.ExecuteAsync(sql, new { id = idSucursal });
    }

    // 1 si la OC existe y no está eliminada; null en otro caso.
    public static async Task<System.Nullable<int>> OcVivaAsync(IDbConnection db, long ocId)
    {
        const string sql = @"
            SELECT 1 FROM dbo.orden_compra o
            WHERE o.id = @ocId AND o.es_eliminado = 0;";

        // No row gives null. A null es_eliminado also gives null, because "= 0" is unknown for
        // null.
        return await db.QueryFirstOrDefaultAsync<System.Nullable<int>>(sql, new { ocId });
    }

    // Liga una OC a una planta del catálogo, creándola o actualizándola.
    public static async Task<int> LigarOcPlantaAsync(IDbConnection db, long ocId, int idPlanta, string nombre,
        int? idCliente, string usuario)
    {
        // Same MERGE as LigarOcPlantaSucursalAsync, except sucursal_id, tipo_fuente and
        // activado_en are not set.
        const string sql = @"
        MERGE dbo.compras_cat_planta AS t
        USING (SELECT @idPlanta AS id) AS s ON t.id = s.id
        WHEN MATCHED THEN UPDATE SET nombre = ISNULL(@nombre, t.nombre), cliente_origen_id = @idCliente,
            actualizado_en = SYSDATETIME(), actualizado_por = @by
        WHEN NOT MATCHED THEN INSERT (id, nombre, activo, cliente_origen_id, creado_por) VALUES (@idPlanta, @nombre, 1, @idCliente, @by);
        UPDATE dbo.orden_compra SET planta_id = @idPlanta WHERE id = @oc;";
        return await db.ExecuteAsync(sql, new { oc = ocId, idPlanta, nombre, idCliente, by = usuario });
    }

    // Gasto por planta: número de OC y litros, filtrable por fecha de emisión.
    public static async Task<System.Collections.Generic.List<dynamic>> GastoPorPlantaAsync(IDbConnection db,
        System.Nullable<System.DateTime> dDesde, System.Nullable<System.DateTime> dHasta)
    {
        // Each date bound is appended only when given. For example, with only dDesde set, orders
        // from that date onward are counted with no upper limit, and with neither set every
        // non-deleted order is counted.
        var sb = new System.Text.StringBuilder();
        if (dDesde is not null) sb.Append(" AND o.fecha_emision >= @dDesde");
        if (dHasta is not null) sb.Append(" AND o.fecha_emision <= @dHasta");

        // Orders without a plant, or whose planta_id has no catalogue row, are grouped under the
        // placeholder label. Groups are split per mx_jalvirex_code and sorted by litres, then order
        // count.
        var sql = @"
            SELECT ISNULL(cp.nombre, N'(Sin planta pro · heredado)') AS planta, o.mx_jalvirex_code AS codigoRevision,
                   CAST(COUNT(*) AS int) AS ocs, CAST(SUM(o.cantidad_aceite) AS int) AS litros
            FROM dbo.orden_compra AS o
            LEFT JOIN dbo.compras_cat_planta AS cp ON cp.id            = o.planta_id
            WHERE ISNULL(o.es_eliminado,0) = 0" + sb + @"
            GROUP BY ISNULL(cp.nombre, N'(Sin planta pro · heredado)'), o.mx_jalvirex_code
            ORDER BY litros DESC, ocs DESC;";
        // Both dates are always passed, even when the appended text does not use them.
        return (await db.QueryAsync(sql, new { dDesde, dHasta })).ToList();
    }
}
