/*
 * The order-status methods of VentasSql that PedidosController.ActualizarEstatus calls, written from that caller
 * over the module's status data class (PedidosEstatusDatos), which holds the same steps; the
 * document lines and the related order read the compile-only Sql table. The statements are not
 * in the source, so these do not run here.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Utilidades;

namespace EnlaceComercialPro.Modulos;

internal static partial class VentasSql
{
    internal static Task<dynamic?> GetPedidoBasicoAsync(IDbConnection db, IDbTransaction tx, int idPedido)
        => PedidosEstatusDatos.EstadoParaCambioAsync(db, tx, idPedido);

    internal static Task<int> AdquirirBloqueoAsync(IDbConnection db, IDbTransaction tx, string recurso)
        => PedidosEstatusDatos.CandadoCancelarAsync(db, tx, recurso);

    internal static async Task<IEnumerable<object>> GetPartidasPedidoBritevexAsync(IDbConnection db, IDbTransaction tx, long documentId)
        => await db.QueryAsync(Sql.PedidoPartidasBritevex, new { documentId }, tx);

    internal static Task<int> UpdatePedidoTbEstAsync(IDbConnection db, IDbTransaction tx, int idPedido, string estatus, string? folio, string estatusPrevio)
        => PedidosEstatusDatos.ActualizarEstatusAsync(db, tx, idPedido, estatus, folio, estatusPrevio);

    internal static Task<int> RegistrarBitacoraEstatusAsync(IDbConnection db, IDbTransaction tx, int idPedido, string? anterior, string nuevo, string usuario)
        => PedidosEstatusDatos.HistorialAsync(db, tx, idPedido, anterior, nuevo, usuario);

    internal static Task<long?> GetIdPedidoRelacionadoAsync(IDbConnection db, int idPedido)
        => db.ExecuteScalarAsync<long?>(Sql.PedidoRelacionado, new { idPedido });
}
