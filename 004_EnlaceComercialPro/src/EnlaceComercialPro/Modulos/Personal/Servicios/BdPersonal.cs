/*
 * The two database helpers SincBritevexService calls on a company's personnel database: whether a
 * table exists, and running a statement.
 */
using System.Data;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class BdPersonal
{
    public static async Task<bool> TablaExisteAsync(SqlConnection cn, string tabla)
        => await cn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM sys.tables WHERE name = @tabla", new { tabla }) > 0;

    public static Task<int> EjecutarAsync(SqlConnection cn, IDbTransaction? tx, string sql, object? parametros = null)
        => cn.ExecuteAsync(sql, parametros, tx);
}
