/*
 * Wraps each query the customer order page needs in a one-line Dapper call: the customer's plants,
 * the product check, the customer check, and order creation. Creation runs inside a transaction
 * the caller opens and owns. On that transaction the double-click lock comes first, then a lookup
 * for an identical recent order whose id is returned if found, and only otherwise the insert.
 */
using System.Data;
using System.Dynamic;
using Dapper;
using EnlaceComercialPro.Servicios;
using EnlaceComercialPro.Utilidades;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Operaciones de la pagina del cliente: plantas, producto a la venta, cliente vigente y
/// creacion del pedido portal (candado de doble clic + idempotencia).
/// </summary>
public static class PedidoClienteDatos
{
    /// <summary>
    /// Rows come back as untyped objects, so callers read the columns by name at runtime.
    /// </summary>
    public static Task<IEnumerable<object>> PlantasAsync(IDbConnection db, int clienteId)
        => db.QueryAsync<object>(Sql.ClientePlantas, new { clienteId });

    /// <summary>
    /// Null when the query returns no row or a null first column.
    /// </summary>
    public static Task<int?> ProductoALaVentaAsync(IDbConnection db, string codigo)
        => db.ExecuteScalarAsync<int?>(Sql.ProductoAlaVenta, new { c = codigo });

    /// <summary>1 si el cliente esta visible/vigente, 0 si no existe o fue dado de baja.</summary>
    public static Task<int> ClienteVivoAsync(IDbConnection db, int be)
        => db.ExecuteScalarAsync<int>(Sql.ClienteVivo, new { be });

    /// <summary>
    /// The result is the first column of the first row the lock query returns. It runs on tx so the
    /// lock is bound to the same transaction as the lookup and the insert that follow.
    /// </summary>
    public static Task<int> CandadoDobleClicAsync(IDbConnection db, IDbTransaction tx, string res)
        => db.ExecuteScalarAsync<int>(Sql.LlavePedidoDobleClic, new { res }, tx);

    /// <summary>Si el doble clic/reenvio repite el mismo pedido, regresa el idPedido ya creado.</summary>
    public static Task<int?> PedidoIgualRecienteAsync(IDbConnection db, IDbTransaction tx,
        string usuario, int businessEntityID, string planta, string notasCliente, string detalleJSON)
        => db.QueryFirstOrDefaultAsync<int?>(Sql.PedidoIgualReciente,
            new { Usuario = usuario, BusinessEntityID = businessEntityID, Planta = planta, NotasCliente = notasCliente, DetalleJSON = detalleJSON }, tx);

    /// <summary>
    /// QuerySingleAsync throws unless exactly one row comes back, and the new idPedido is read from
    /// it. Using the same tx as the lock keeps the check and the insert in one unit.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, IDbTransaction tx,
        int businessEntityID, string planta, string notasCliente, string detalleJSON, string usuario)
        => db.QuerySingleAsync<int>(Sql.PedidoInsertar,
            new { BusinessEntityID = businessEntityID, Planta = planta, NotasCliente = notasCliente, DetalleJSON = detalleJSON, Usuario = usuario }, tx);
}
