/*
 * Feeds the order inbox for the seller and for the customer's own "my orders" view, and keeps
 * order state in line with Lorlerel documents. The list methods build their SQL by joining fixed
 * fragments from Sql in a set order. The optional user filter is shared with the heartbeat key so
 * both cover the same rows. Other methods cancel orders whose document is gone, release cancelled
 * invoices, and find newer documents of a module together with their quantities per product. Each
 * call is a single statement with no transaction, apart from the optional tx on
 * TipoDocumentoModuloAsync.
 */
using System.Data;
using System.Dynamic;
using Dapper;
using EnlaceComercialPro.Servicios;
using EnlaceComercialPro.Utilidades;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Las listas de la bandeja de pedidos (vendedor y "mis pedidos" del cliente), la funcion
/// compartida que cancela los pedidos cuyo documento de Lorlerel ya no existe, y el control
/// del intento de creacion del pedido en Lorlerel.
/// </summary>
public static class PedidosBandejaDatos
{
    /// <summary>
    /// cid is passed through as given, including null. The result is the number of affected rows
    /// reported by ExecuteAsync.
    /// </summary>
    public static Task<int> CancelarPorDocumentoPerdidoAsync(IDbConnection db, long? cid)
        => db.ExecuteAsync(Sql.PedidosCancelarPorDocumentoPerdido, new { cid });

    /// <summary>
    /// True only when the scalar is exactly 1. A missing row or a null comes back from
    /// ExecuteScalarAsync&lt;int&gt; as 0, so it reads as false.
    /// </summary>
    public static async Task<bool> IntentoListoAsync(IDbConnection db)
        => await db.ExecuteScalarAsync<int>(Sql.PedidoIntentoListo) == 1;

    /// <summary>
    /// Returns the affected row count, so 0 means no row matched idPedido.
    /// </summary>
    public static Task<int> LimpiarIntentoAsync(IDbConnection db, int idPedido)
        => db.ExecuteAsync(Sql.PedidoClearIntento, new { id = idPedido });

    /// <summary>IdTipo de un modulo en el directorio de Lorlerel.</summary>
    public static Task<int?> TipoDocumentoModuloAsync(IDbConnection db, int moduleId,
        IDbTransaction? tx = null)
        => db.ExecuteScalarAsync<int?>(Sql.TipoDocumentoModulo, new { m = moduleId }, tx);

    /// <summary>
    /// Documentos de Lorlerel del cliente, del mismo modulo, mas nuevos que el que esta
    /// ligado como base.
    /// </summary>
    public static Task<IEnumerable<long>> DocsSinPedidoPosterioresAsync(IDbConnection db,
        long beid, int moduleId, long docBase, long sourceDocId)
        => db.QueryAsync<long>(Sql.DocsSinPedidoPosteriores,
            new { be = beid, mod = moduleId, @base = docBase, src = sourceDocId });

    /// <summary>Contenido de un documento: cantidad por producto.</summary>
    public static Task<IEnumerable<(long ProductID, decimal Cantidad)>> CantidadPorProductoAsync(
        IDbConnection db, long doc)
        => db.QueryAsync<(long ProductID, decimal Cantidad)>(Sql.DocCantidadPorProducto,
            new { doc });

    /// <summary>
    /// Libera de sus pedidos los documentos de facturas canceladas o con el cliente
    /// reasignado.
    /// </summary>
    public static Task<int> LiberarFacturasCanceladasAsync(IDbConnection db,
        long? cid, int? idPedido)
        => db.ExecuteAsync(Sql.LiberarFacturasCanceladas, new { cid, id = idPedido });

    /// <summary>
    /// "Mis pedidos" del cliente. Con soloDelUsuario solo se ven los del usuario;
    /// sin el, todos los del cliente.
    /// </summary>
    public static Task<IEnumerable<Modelos.PedidoBandejaDto>> MisPedidosAsync(IDbConnection db,
        int clienteId, string usuario, bool soloDelUsuario)
    {
        // The SQL is built in a fixed order: base query, then the user filter, then the limit. The
        // filter must come before the limit fragment or the statement would not form.
        var sql = Sql.PedidosMisPedidos;
        // Only the filter fragment depends on soloDelUsuario. The usuario parameter is sent either
        // way.
        if (soloDelUsuario) sql += Sql.PedidosMisPedidosScopeUsuario;
        sql += Sql.PedidosMisPedidosLimit;
        // Both clienteId and usuario are always bound, even when the filter is left out, so the
        // query text alone decides which of them it uses.
        return db.QueryAsync<Modelos.PedidoBandejaDto>(sql,
            new { clienteId, usuario });
    }

    /// <summary>Llave del SSE "mis pedidos": lo que ve la misma persona que la consulta.</summary>
    public static Task<string?> MisPedidosLatidoAsync(IDbConnection db,
        int clienteId, string usuario, bool soloDelUsuario)
    {
        // Uses the same scope fragment as MisPedidosAsync, so the key changes only when rows in
        // that same view change. For example, with soloDelUsuario false the SQL is Latido + "" +
        // LatidoCierre.
        var scope = soloDelUsuario ? Sql.PedidosMisPedidosScopeUsuario : "";
        var sql = Sql.PedidosMisPedidosLatido + scope + Sql.PedidosMisPedidosLatidoCierre;
        return db.ExecuteScalarAsync<string?>(sql, new { clienteId, usuario });
    }

    /// <summary>
    /// Bandeja: los pedidos mas recientes (tope acotado) o la busqueda entera si el
    /// operador capturo texto.
    /// </summary>
    public static Task<IEnumerable<dynamic>> BandejaAsync(IDbConnection db,
        long? cid, int tope, DateTime? desde, int conTexto, string? like, long num)
        => db.QueryAsync(Sql.PedidosBandeja,
            new { cid, tope, desde, conTexto, like, num });

    /// <summary>Cuenta de pedidos abiertos antes de la fecha dada.</summary>
    public static Task<int> AbiertosAntesDeAsync(IDbConnection db, long? cid, DateTime? desde)
        => db.ExecuteScalarAsync<int>(Sql.PedidosCuentaAntesDe, new { cid, desde });
}
