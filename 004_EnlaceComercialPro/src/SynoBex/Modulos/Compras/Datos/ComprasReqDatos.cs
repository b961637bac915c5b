/*
 * Data routines of the counter purchase over requisition lines (SynoBex ComprasFlujoController:
 * req/lista, mostrador/atender) and of its folder, database and document-chain helpers, written
 * from their callers. The statements are not in the source (ComprasReqSql, compile-only), so these
 * reads and writes do not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Compras.Modelos;

namespace SynoBex.Modulos.Compras;

internal static class ComprasReqSql
{
    internal static string TablaReq => "";
    internal static string ReqLista => "";
    internal static string ReqContabOrigen => "";
    internal static string AfectarReq => "";
    internal static string AtenderLineaMostrador => "";
    internal static string ContabilizarReqAfectado => "";
    internal static string LeerParametro => "";
    internal static string ListarBases => "";
    internal static string RfcEnBase => "";
    internal static string ModSrc => "";
    internal static string DocSrc => "";
}

internal static class ComprasReqDatos
{
    internal static async Task<bool> ExisteTablaReqAsync(this SqlConnection db) =>
        await db.ExecuteScalarAsync<int?>(ComprasReqSql.TablaReq) > 0;

    internal static async Task<List<ReqLineaFila>> ReqListaAsync(this SqlConnection db, string? estado) =>
        (await db.QueryAsync<ReqLineaFila>(ComprasReqSql.ReqLista, new { estado })).ToList();

    /// <summary>Módulo y documento de origen del contabilizado que generó cada línea, por línea.</summary>
    internal static async Task<Dictionary<int, (string? Modulo, string? Doc)>> ReqContabOrigenAsync(this SqlConnection db) =>
        (await db.QueryAsync<ReqOrigenFila>(ComprasReqSql.ReqContabOrigen)).GroupBy(o => o.Linea)
            .ToDictionary(g => g.Key, g => (g.First().Modulo, g.First().Doc));

    /// <summary>Mensaje del estado de la REQ tras afectarla; null si la línea no existe.</summary>
    internal static Task<string?> AfectarReqAsync(this SqlConnection db, SqlTransaction tx, int id) =>
        db.QueryFirstOrDefaultAsync<string?>(ComprasReqSql.AfectarReq, new { id }, tx);

    internal static Task<int> AtenderReqLineaMostradorAsync(this SqlConnection db, SqlTransaction tx, int id, int lineaId, decimal cantidad) =>
        db.ExecuteAsync(ComprasReqSql.AtenderLineaMostrador, new { id, lineaId, cantidad }, tx);

    internal static Task<int> ContabilizarReqAfectadoAsync(this SqlConnection db, SqlTransaction tx, int id, int concepto) =>
        db.ExecuteAsync(ComprasReqSql.ContabilizarReqAfectado, new { id, concepto }, tx);

    internal static Task<string?> LeerParametroAsync(this SqlConnection db, int parametro) =>
        db.QueryFirstOrDefaultAsync<string?>(ComprasReqSql.LeerParametro, new { parametro });

    internal static async Task<List<string>> ListarBasesAsync(this SqlConnection db) =>
        (await db.QueryAsync<string>(ComprasReqSql.ListarBases)).ToList();

    /// <summary>RFC de la empresa guardado en la base indicada (nombre ya validado por el llamador).</summary>
    internal static Task<string?> RfcEnBaseAsync(this SqlConnection db, string baseDatos, int parametro) =>
        db.QueryFirstOrDefaultAsync<string?>(ComprasReqSql.RfcEnBase.Replace("{db}", baseDatos), new { parametro });

    internal static Task<ModSrcFila?> ModSrcAsync(this SqlConnection db, long docId) =>
        db.QueryFirstOrDefaultAsync<ModSrcFila?>(ComprasReqSql.ModSrc, new { id = docId });

    internal static Task<long?> DocSrcAsync(this SqlConnection db, long docId, int relacion) =>
        db.QueryFirstOrDefaultAsync<long?>(ComprasReqSql.DocSrc, new { id = docId, relacion });

    /// <summary>La carpeta que contiene a la ruta (un nivel arriba); "" si no tiene.</summary>
    internal static string RecortarRuta(this string ruta, int selector) =>
        Path.GetDirectoryName((ruta ?? "").Trim().TrimEnd('\\', '/')) ?? "";
}
