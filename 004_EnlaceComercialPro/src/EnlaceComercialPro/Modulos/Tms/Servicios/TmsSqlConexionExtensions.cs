/*
 * Dapper calls under the names TmsService.ConfigGastos uses (ConsultarUnoAsync, ConsultarListaAsync, ...),
 * written from that caller.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

internal static class TmsSqlConexionExtensions
{
    /// <summary>
    /// Returns the first row mapped to T, or T's default when the query yields no rows.
    /// </summary>
    public static Task<T?> ConsultarUnoAsync<T>(this IDbConnection c, string sql, object? p = null) => c.QueryFirstOrDefaultAsync<T>(sql, p);

    /// <summary>
    /// Awaits the whole query, then copies its rows into a new list.
    /// </summary>
    public static async Task<List<T>> ConsultarListaAsync<T>(this IDbConnection c, string sql, object? p = null) => (await c.QueryAsync<T>(sql, p)).ToList();

    /// <summary>
    /// Unlike ConsultarListaAsync, hands back Dapper's sequence without copying it into a list.
    /// </summary>
    public static Task<IEnumerable<T>> ConsultarAsync<T>(this IDbConnection c, string sql, object? p = null) => c.QueryAsync<T>(sql, p);

    /// <summary>
    /// Yields the first column of the first row, converted to T.
    /// </summary>
    public static Task<T?> ConsultarScalarAsync<T>(this IDbConnection c, string sql, object? p = null) => c.ExecuteScalarAsync<T>(sql, p);

    /// <summary>
    /// Returns the affected-row count Dapper reports.
    /// </summary>
    public static Task<int> EjecutarAsync(this IDbConnection c, string sql, object? p = null) => c.ExecuteAsync(sql, p);
}
