/*
 * Members of ComprasFlujoController that the AprobarOc piece (aprobar / aprobar-oc) calls and that stand in no
 * piece, written from their callers: the pending authorization of a purchase order, its pending
 * levels, the order row, the requisition links and the confirmation. Their statements are not in the
 * source (ComprasFlujoSql, compile-only), so they do not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static Task<dynamic?> ObtenerAutorizacionPendienteAsync(SqlConnection cn, SqlTransaction tx, long oc) =>
        cn.QueryFirstOrDefaultAsync<dynamic?>(ComprasFlujoSql.OcAutorizacionPendiente, new { oc }, tx);

    private static Task<int> ContarNivelesPendientesAsync(SqlConnection cn, SqlTransaction tx, long oc) =>
        cn.ExecuteScalarAsync<int>(ComprasFlujoSql.OcNivelesPendientes, new { oc }, tx);

    private static Task<dynamic?> ObtenerOrdenCompraAsync(SqlConnection cn, SqlTransaction tx, long oc) =>
        cn.QueryFirstOrDefaultAsync<dynamic?>(ComprasFlujoSql.OcAprobacionLeer, new { oc }, tx);

    private static Task<int> VincularRequisicionAsync(SqlConnection cn, SqlTransaction tx, long idRequisicion, long oc, long idAutorizacion) =>
        cn.ExecuteAsync(ComprasFlujoSql.OcVincularRequisicion, new { idRequisicion, oc, idAutorizacion }, tx);

    private static Task<int> VincularRequisicionesAsync(SqlConnection cn, SqlTransaction tx, List<long> ids, long oc) =>
        cn.ExecuteAsync(ComprasFlujoSql.OcVincularRequisiciones, new { ids, oc }, tx);

    private static Task<int> ConfirmarOrdenCompraAsync(SqlConnection cn, SqlTransaction tx, long oc) =>
        cn.ExecuteAsync(ComprasFlujoSql.OcConfirmar, new { oc }, tx);
}
