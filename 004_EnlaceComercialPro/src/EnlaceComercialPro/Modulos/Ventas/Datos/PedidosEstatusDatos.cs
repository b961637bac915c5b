/*
 * Carries out an order status change inside a transaction the caller provides. It reads the
 * current state, takes the cancel lock, lists lines to return to stock, updates the status, then
 * writes the history entry and the Britevex audit record on the same tx. The update statement is
 * built from fragments: status column, folio, condition and cancel clause are added or skipped in
 * a fixed order. The invoice lookup and the two timeline reads run without a transaction. The
 * timeline history either includes the user column or uses the fragment without it.
 */
using System.Data;
using System.Dynamic;
using Dapper;
using EnlaceComercialPro.Servicios;
using EnlaceComercialPro.Utilidades;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Lo que se usa al cambiar el estatus de un pedido: el estado actual, el candado de
/// cancelar, las existencias por reintegrar, el cambio de estatus con su bitacora y
/// auditoria, la factura ligada y la linea de tiempo del pedido.
/// Los metodos con transaccion reciben el IDbConnection y el IDbTransaction desde afuera.
/// </summary>
public static class PedidosEstatusDatos
{
    /// <summary>Estado y documento actuales del pedido, para validar la transicion.</summary>
    public static Task<dynamic?> EstadoParaCambioAsync(IDbConnection db, IDbTransaction? tx,
        int idPedido) => db.QueryFirstOrDefaultAsync(Sql.PedidosEstadoParaCambio,
            new { id = idPedido }, transaction: tx);

    /// <summary>
    /// Candado de la cancelacion, dentro de la misma transaccion que cambia el estatus.
    /// </summary>
    public static Task<int> CandadoCancelarAsync(IDbConnection db, IDbTransaction? tx,
        string res) => db.ExecuteScalarAsync<int>(Sql.LlavePedidoCancelar,
            new { res }, transaction: tx);

    /// <summary>Lineas del pedido pendientes de reintegrar al inventario al cancelarlo.</summary>
    public static Task<IEnumerable<dynamic>> ExistenciasDelPedidoAsync(IDbConnection db,
        IDbTransaction? tx, long documentIdPedido)
        => db.QueryAsync(Sql.PedidosEsRenglonlPendienteDeReintegro,
            new { documentIdPedido }, transaction: tx);

    /// <summary>
    /// Cambia el estatus del pedido, marca la columna que corresponde al nuevo estatus y,
    /// si viene, guarda el folio.
    /// </summary>
    public static Task<int> ActualizarEstatusAsync(IDbConnection db, IDbTransaction? tx,
        int idPedido, string estatus, string? folio, string estatusPrevio)
    {
        // A null estatus is turned into "" so the switch gets a value. Any status other than the
        // four listed gives null, and then no column fragment is added.
        var columnaEstatus = (estatus ?? "") switch
        {
            Pedidos.EstatusPedido.Procesando => Sql.PedidosMasProcesamientoColumnaProcesando,
            Pedidos.EstatusPedido.Surtido => Sql.PedidosMasProcesamientoColumnaSurtido,
            Pedidos.EstatusPedido.Completado => Sql.PedidosMasProcesamientoColumnaCompletado,
            Pedidos.EstatusPedido.Cancelado => Sql.PedidosMasProcesamientoColumnaCancelado,
            _ => null,
        };
        // Fragments are joined in a fixed order: update head, optional status column, optional
        // folio, condition, and the cancel clause last.
        var sql = Sql.PedidosMasProcesamientoActualizar;
        // The column fragment is wrapped in its start and end parts only when the status matched.
        if (columnaEstatus != null)
            sql = sql + Sql.PedidosMasProcesamientoColumnaInicio + columnaEstatus
                + Sql.PedidosMasProcesamientoColumnaFin;
        // A folio that is empty or only whitespace is treated as missing. The Folio parameter is
        // still bound either way.
        if (!string.IsNullOrWhiteSpace(folio))
            sql += Sql.PedidosMasProcesamientoFolio;
        // The condition always comes after the SET fragments. Only the cancel fragment may follow
        // it.
        sql += Sql.PedidosMasProcesamientoCondicion;
        // Compares the original estatus, not the null-coalesced one. For example, Cancelado with
        // folio "A1" builds Actualizar + ColumnaInicio + ColumnaCancelado + ColumnaFin + Folio +
        // Condicion + Cancelado.
        if (estatus == Pedidos.EstatusPedido.Cancelado)
            sql += Sql.PedidosMasProcesamientoCancelado;
        // All four parameters are sent whichever fragments were added. The returned count lets the
        // caller see whether the condition matched any row.
        return db.ExecuteAsync(sql,
            new { IdPedido = idPedido, Estatus = estatus, Folio = folio, EstatusPrevio = estatusPrevio },
            transaction: tx);
    }

    /// <summary>Entrada en la bitacora del cambio de estatus, en la misma transaccion.</summary>
    public static Task<int> HistorialAsync(IDbConnection db, IDbTransaction? tx,
        int idPedido, string? anterior, string nuevo, string usuario)
        => db.ExecuteAsync(Sql.PedidosMasProcesamientoHistorial,
            new { IdPedido = idPedido, Anterior = anterior, Nuevo = nuevo, Usuario = usuario }, transaction: tx);

    /// <summary>
    /// Registra en la auditoria la baja en Britevex, dentro de la transaccion recibida.
    /// </summary>
    public static Task<int> AuditoriaBajaBritevexAsync(IDbConnection db, IDbTransaction? tx,
        string u, string d, string ip)
        => db.ExecuteAsync(Sql.AuditoriaBajaBritevex,
            new { u, d, ip }, transaction: tx);

    /// <summary>El documento de factura ligado al pedido, si ya hay uno.</summary>
    public static Task<long?> FacturaDelPedidoAsync(IDbConnection db, int idPedido)
        => db.ExecuteScalarAsync<long?>(Sql.PedidosFacturaDelPedido, new { id = idPedido });

    /// <summary>Encabezado del pedido para la linea de tiempo.</summary>
    public static Task<dynamic?> TimelinePedidoAsync(IDbConnection db, int idPedido)
        => db.QueryFirstOrDefaultAsync(
            Sql.PedidosMasProcesamientoTimelinePedido, new { id = idPedido });
    /// <summary>Bitacora de cambios del pedido.</summary>
    public static Task<IEnumerable<dynamic>> TimelineHistorialAsync(IDbConnection db,
        int idPedido, bool conUsuario)
    {
        // With conUsuario the literal ",HistorialUsuario" is added as written, so its leading
        // comma continues the column list. Without it, the Sql fragment for the case without the
        // user is used.
        var columnaUsuario = conUsuario ? ",HistorialUsuario" : Sql.PedidosMasProcesamientoTimelineSinUsuario;
        var sql = Sql.PedidosMasProcesamientoTimelineHistorial + columnaUsuario
            + Sql.PedidosMasProcesamientoTimelineHistorialCierre;
        // Only id is bound, so neither history fragment may use other parameters.
        return db.QueryAsync(sql, new { id = idPedido });
    }
}
