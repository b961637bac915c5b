/*
 * Piece of Despacho: ConsultarFilasAsync is missing from every Despacho file and is written from its callers
 * (SoporteConsultasService): it runs a query on the given connection and answers its rows untyped.
 */
using Dapper;

internal static partial class Despacho
{
    internal static async System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> ConsultarFilasAsync(
        System.Data.IDbConnection cn, string sql, object? param, System.Data.IDbTransaction? tx,
        int? timeout, System.Data.CommandType? tipo, int selector)
        => await cn.QueryAsync(sql, param, tx, timeout, tipo);
}
