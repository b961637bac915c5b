/*
 * Dapper shorthands of the Datos classes (CuentaDatos, BritevexConfiguracionDatos): X executes, Q
 * queries rows. Written from their callers.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

internal static class DbW
{
    /// <summary>set: the statement runs after SET NOCOUNT ON (its row count is then not reported).</summary>
    internal static Task<int> X(IDbConnection db, string sql, object? param = null, bool set = false)
        => db.ExecuteAsync(set ? "SET NOCOUNT ON; " + sql : sql, param);
    internal static Task<IEnumerable<dynamic>> Q(IDbConnection db, string sql, object? param = null) => db.QueryAsync(sql, param);
}
