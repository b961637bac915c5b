/*
 * Looks up and maintains the mapping between a customer's own product codes and catalogue
 * products, with each method running one SqlEBOHomol command through Dapper. Lookups return null
 * when nothing matches. The write methods accept the caller's transaction, so a lock, a check that
 * the client or product still exists, and the insert or update can commit as one unit.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class BuzonOCHomologacionDatos
{
    public static Task<long?> CustomerIdAsync(IDbConnection c, int beid, IDbTransaction? tx = null) =>
        c.ExecuteScalarAsync<long?>(SqlEBOHomol.CustomerId, new { beid }, tx);

    public static Task<IEnumerable<SkuCliente>> SkusAsync(IDbConnection c, long customerId,
        IDbTransaction? tx = null) =>
        c.QueryAsync<SkuCliente>(SqlEBOHomol.Skus, new { customerId }, tx);

    /// <summary>
    /// The tuple names follow the selected columns, but Dapper fills them by position; the patrones
    /// array is expanded into one parameter per element.
    /// </summary>
    public static Task<IEnumerable<(string codigo_cliente, int mod, string descripcion_norm, string line_code)>>
        HomologRespaldoAsync(IDbConnection c, int beid, string[] patrones) =>
        c.QueryAsync<(string, int, string, string)>(SqlEBOHomol.HomologRespaldo,
            new { beid, patrones });

    public static Task<long?> SkuPorCodigoAsync(IDbConnection c, IDbTransaction? tx,
        long customerId, string cod) =>
        c.ExecuteScalarAsync<long?>(SqlEBOHomol.SkuPorCodigo, new { customerId, cod }, tx);

    public static Task<IEnumerable<(long ProductId, string Desc)>> SkusSinCodigoAsync(IDbConnection c,
        IDbTransaction? tx, long customerId) =>
        c.QueryAsync<(long, string)>(SqlEBOHomol.SkusSinCodigo, new { customerId }, tx);

    public static Task<int> ActualizarSkuAsync(IDbConnection c, IDbTransaction? tx,
        long productId, string desc, long id) =>
        c.ExecuteAsync(SqlEBOHomol.ActualizarSku, new { productId, desc, id }, tx);

    public static Task<int> InsertarSkuAsync(IDbConnection c, IDbTransaction? tx,
        long productId, long customerId, string cod, string desc) =>
        c.ExecuteAsync(SqlEBOHomol.InsertarSku, new { productId, customerId, cod, desc }, tx);

    public static Task<long?> ClienteVivoAsync(IDbConnection c, IDbTransaction tx, int beid) =>
        c.ExecuteScalarAsync<long?>(SqlEBOHomol.ClienteVivo, new { beid }, tx);

    public static Task<SkuCliente?> ProductoVivoAsync(IDbConnection c, IDbTransaction tx, long productId) =>
        c.QueryFirstOrDefaultAsync<SkuCliente>(SqlEBOHomol.ProductoVivo, new { productId }, tx);

    /// <summary>
    /// Unlike the other lock wrappers, this one uses ExecuteAsync, so the int returned is the
    /// affected-row count reported by the driver rather than a selected value.
    /// </summary>
    public static Task<int> CandadoSkuClienteAsync(IDbConnection c, IDbTransaction? tx, string recurso) =>
        c.ExecuteAsync(SqlEBOHomol.CandadoSkuCliente, new { res = recurso }, tx);

    /// <summary>
    /// Both the raw query text and a ready-made like pattern are passed in; no wildcards are added
    /// here.
    /// </summary>
    public static Task<IEnumerable<BuzonProducto>> ProductosALaVentaAsync(IDbConnection c, string q, string like) =>
        c.QueryAsync<BuzonProducto>(SqlEBOHomol.ProductosALaVenta, new { q, like });
}
