/*
 * Connection helpers of the purchase flow that ComprasFlujoController's pieces call as SqlHelper.* and
 * as extensions of SqlConnection, written from their callers: the operation-to-purchase-order lookup,
 * the pending CFDI pushed to the flow's operations and the supplier requirement of an operation. Their
 * statements are not in the source (ComprasFlujoSql, compile-only), so these do not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static partial class SqlHelper
{
    internal static SqlConnection OpenConnection(string cs)
    {
        var db = new SqlConnection(cs);
        db.Open();
        return db;
    }
}

internal static class ComprasFlujoConexion
{
    internal static Task<long?> GetOcIdFromFlujoAsync(this SqlConnection db, long finOpId, int timeoutSeg) =>
        db.ExecuteScalarAsync<long?>(ComprasFlujoSql.OcDeOperacionFlujo, new { finOpId }, commandTimeout: timeoutSeg);

    internal static Task<long?> GetInt64FromTextoAsync(this SqlConnection db, string finOpId) =>
        db.ExecuteScalarAsync<long?>(ComprasFlujoSql.OcDeOperacionTexto, new { finOpId });

    internal static Task<int> PropagarCfdiAFlujoAsync(this SqlConnection db, List<long> ids, bool tieneSerieFolio, string serieFolio, string uuid) =>
        db.ExecuteAsync(ComprasFlujoSql.FlujoPropagarCfdi,
            new { ids, serieFolio = tieneSerieFolio ? serieFolio : null, uuid = uuid.Length == 0 ? null : uuid });

    internal static Task<int> EliminarRequerimientoFlujoAsync(this SqlConnection db, long finOpId, int timeoutSeg) =>
        db.ExecuteAsync(ComprasFlujoSql.RequerimientoFlujoEliminar, new { finOpId }, commandTimeout: timeoutSeg);

    internal static Task<int> UpsertRequerimientoFlujoAsync(this SqlConnection db, long finOpId, string? claveProveedor, string? razonSocialProveedor,
        string? departamentoClave, string? claveProducto, DateTime? programadoPara, string usuario) =>
        db.ExecuteAsync(ComprasFlujoSql.RequerimientoFlujoGuardar,
            new { finOpId, claveProveedor, razonSocialProveedor, departamentoClave, claveProducto, programadoPara, usuario });
}
