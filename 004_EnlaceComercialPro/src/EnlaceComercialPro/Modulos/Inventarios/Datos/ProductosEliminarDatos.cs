/*
 * Soft-deletes a product by stamping its DeletedOn inside a transaction on a connection the caller
 * opens with AbrirAsync and passes to EliminarAsync. Before stamping, EliminarAsync runs its
 * checks in a fixed order: product exists, not yet deleted, no registered copies, not a component
 * of an active kit, no pending delivery. The first check that fails rolls back and returns a
 * result carrying a code and message. Only when every check passes is the update committed and Ok
 * set.
 */
using System.Data;
using Microsoft.Data.SqlClient;
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
namespace EnlaceComercialPro.Modulos.Inventarios.Datos;
public static class ProductosEliminarDatos
{
    public static async Task<SqlConnection> AbrirAsync(string cs)
    {
        var db = new SqlConnection(cs);
        // If opening fails, the connection is disposed before rethrowing; on success the caller
        // owns the open connection and must dispose it.
        try { await db.OpenAsync(); return db; } catch { db.Dispose(); throw; }
    }
    public static async Task<EliminarProductoResultado> EliminarAsync(SqlConnection db, long id, bool conEjemplos)
    {
        using var trx = await db.BeginTransactionAsync();
        try
        {
            var res = new EliminarProductoResultado { Id = id };
            var row = await db.QueryFirstOrDefaultAsync<ProductoEliminarRow>("SELECT TOP 1 ProductID, ProductKey, ProductName, DeletedOn FROM Product WHERE ProductID=@id;", new { id }, trx);
            if (row is null) { await trx.RollbackAsync(); res.NoEncontrado = true; res.Code = "producto.not.found"; res.Motivo = "Libro no existe."; return res; }
            res.ProductKey = row.ProductKey; res.ProductName = row.ProductName;
            // Only a date after 1900-01-01 counts as deleted, so null or a date at or before that
            // value is treated as active, the same rule the kit query applies.
            if (row.DeletedOn is DateTime f && f > new DateTime(1900, 1, 1)) { await trx.RollbackAsync(); res.Code = "producto.already.deleted"; res.Motivo = $"Libro {row.ProductKey} ya fue eliminado (DeletedOn={row.DeletedOn})."; return res; }
            res.RefCount = await db.ExecuteScalarAsync<long>("SELECT COUNT(*) FROM PoolProduct WHERE ProductID=@id;", new { id }, trx);
            if (res.RefCount > 0)
            {
                // Sample copy IDs are fetched only on request and capped at the five lowest
                // EjemplarID values.
                if (conEjemplos) { res.Ejemplos = (await db.QueryAsync<object>("SELECT TOP(5) (EjemplarID) FROM PoolProduct WHERE ProductID=@id ORDER BY EjemplarID;", new { id }, trx)).ToList(); }
                await trx.RollbackAsync(); res.Code = "producto.has.copies"; res.Motivo = $"Libro {row.ProductKey} ({row.ProductName}) tiene {res.RefCount} ejemplar(es) registrado(s).";
                return res;
            }
            var kits = (await db.QueryAsync<ProductoEliminarRow>("SELECT k.ProductID, k.ProductKey, k.ProductName, k.DeletedOn FROM Product k INNER JOIN KitComponent c ON c.KitProductID=k.ProductID WHERE c.KitComponentProductID=@id AND (k.DeletedOn IS NULL OR k.DeletedOn<='19000101');", new { id }, trx)).ToList();
            if (kits.Count > 0)
            {
                await trx.RollbackAsync(); res.Code = "producto.is.kit.component";
                res.Kits = kits.Select(k => (object)new { productId = k.ProductID, productKey = k.ProductKey, productName = k.ProductName }).ToList();
                res.Motivo = $"Libro {row.ProductKey} está referenciado por {kits.Count} kit(s) activo(s): {string.Join(", ", kits.Select(k => k.ProductKey))}.";
                return res;
            }
            res.PendienteEntrega = await db.ExecuteScalarAsync<double>("SELECT ISNULL(SUM(PendingDelivery),0) FROM Stock WHERE ProductID=@id;", new { id }, trx);
            // Rounding to three decimals first means 0.0004 becomes 0.000 and does not block
            // deletion, while 0.0006 becomes 0.001 and does.
            if (Math.Round(res.PendienteEntrega, 3) > 2.2250738585072014e-308) { await trx.RollbackAsync(); res.Code = "producto.pending.delivery"; res.Motivo = $"Libro {row.ProductKey} tiene pendiente de entrega: {Math.Round(res.PendienteEntrega, 3):N3}."; return res; }
            var filas = await db.ExecuteAsync("UPDATE Product SET DeletedOn=GETDATE() WHERE ProductID=@id;", new { id }, trx);
            // Zero rows means the product vanished between the initial read and this update.
            if (filas == 0) { await trx.RollbackAsync(); res.Code = "producto.not.found"; res.Motivo = "Libro no existe."; return res; }
            await trx.CommitAsync();
            res.Ok = true; return res;
        }
        catch { try { await trx.RollbackAsync(); } catch { } throw; }
    }
}
