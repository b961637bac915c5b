/*
 * Small Dapper helpers that CartaPorteController.Catalogos calls (EnlaceSuite.Shared.Odbc.Db), written from
 * that caller: a connection from a connection string, a query whose values bind in order as @p0,
 * @p1, ..., a LIKE pattern and an error log line.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceSuite.Shared.Odbc;

public static class Db
{
    /// <summary>Connection for the string; it opens on first use, whatever the caller's mode.</summary>
    public static SqlConnection Cnn(string conexion, int modo) => new(conexion);

    public static async Task<List<object>> QSql(SqlConnection cn, string sql, params object?[] valores)
    {
        var p = new DynamicParameters();
        for (var i = 0; i < valores.Length; i++) p.Add("p" + i, valores[i]);
        return (await cn.QueryAsync(sql, p)).Cast<object>().ToList();
    }

    /// <summary>Pattern with the given ends; a positive max cuts the middle to that length.</summary>
    public static string BuildLike(string inicio, string texto, string fin, int max)
        => inicio + (max > 0 && texto.Length > max ? texto[..max] : texto) + fin;

    public static void Log(ILogger logger, Exception ex, string donde) => logger.LogError(ex, "{Donde}", donde);
}
