/*
 * Takes and releases an exclusive application lock named after the invoice id. The lock can be
 * owned by the session or by a transaction, and both ways wait up to 2000 ms. Because both use the
 * same resource name, a holder of either kind blocks the other for that invoice.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

// Candado por factura mediante sp_getapplock, sobre un recurso armado a partir
// del identificador de la factura.
public static class FacturasCandadoDatos
{
    /// <summary>
    /// Each invoice gets its own lock name, for example 42 gives "FAC-CFDI-42", so locks on
    /// different invoices never block each other.
    /// </summary>
    public static string RecursoFactura(long documentId) => $"FAC-CFDI-{documentId}";

    // Toma el candado sobre la sesión. Devuelve el código de sp_getapplock:
    // 0 o 1 si se adquirió; negativo si falló.
    public static Task<int> TomarSesionAsync(IDbConnection db, long documentId) =>
        db.ExecuteScalarAsync<int>(@"
            DECLARE @r int;
            EXEC @r = sp_getapplock @Resource=@res, @LockMode='Exclusive', @LockOwner='Session', @LockTimeout=2000;
            SELECT @r;", new { res = RecursoFactura(documentId) });

    // Toma el candado dentro de la transacción indicada.
    public static Task<int> TomarTransaccionAsync(IDbConnection db, System.Data.IDbTransaction tx, long documentId) =>
        db.ExecuteScalarAsync<int>(@"
            DECLARE @r int;
            EXEC @r = sp_getapplock @Resource=@res, @LockMode='Exclusive', @LockOwner='Transaction', @LockTimeout=2000;
            SELECT @r;", new { res = RecursoFactura(documentId) }, tx);

    /// <summary>
    /// A session-owned lock lasts until it is released or the session ends, so it must be released
    /// on the same connection that took it. A transaction-owned lock ends with its commit or
    /// rollback.
    /// </summary>
    public static Task SoltarSesionAsync(IDbConnection db, long documentId) =>
        db.ExecuteAsync(
            "EXEC sp_releaseapplock @Resource=@res, @LockOwner='Session'",
            new { res = RecursoFactura(documentId) });
}
