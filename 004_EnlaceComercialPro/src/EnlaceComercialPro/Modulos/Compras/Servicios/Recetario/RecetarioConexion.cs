/*
 * Connection helpers of the recipe book: every read answers rows as column-name dictionaries
 * (case-insensitive, DBNull as null), optionally passed through a transform. Values go as
 * parameters: an object's properties by name, a lone value as @id. Each call takes the
 * transaction that ReceUtil.BeginScopeAsync opened on the same connection, and opens the
 * connection when it is closed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.Conexiones;

public static class RecetarioConexion
{
    public sealed class Tabla
    {
        public List<Dictionary<string, object?>> Filas { get; } = new();
    }

    internal static object? Parametros(object? param)
    {
        if (param == null) return null;
        var t = param.GetType();
        if (t.IsPrimitive || param is string || param is decimal || param is DateTime || param is Guid)
        {
            var p = new DynamicParameters();
            p.Add("id", param);
            return p;
        }
        return param;
    }

    internal static Dictionary<string, object?> Diccionario(object fila)
    {
        var d = new Dictionary<string, object?>(StringComparer.OrdinalIgnoreCase);
        foreach (var kv in (IDictionary<string, object>)fila)
            d[kv.Key ?? ""] = kv.Value is DBNull ? null : kv.Value;
        return d;
    }

    internal static async Task<SqlTransaction?> PrepararAsync(SqlConnection db)
    {
        if (db.State != System.Data.ConnectionState.Open) await db.OpenAsync();
        return ReceUtil.TransaccionDe(db);
    }

    public static async Task<List<Dictionary<string, object?>>> QueryAsync(this SqlConnection db, string sql, object? param = null)
    {
        var tx = await PrepararAsync(db);
        var rows = await SqlMapper.QueryAsync(db, sql, Parametros(param), tx);
        return rows.Select(r => Diccionario((object)r)).ToList();
    }

    public static async Task<List<T>> QueryAsync<T>(this SqlConnection db, string sql, object? param = null,
        Func<Dictionary<string, object?>, T> transform = null!)
        => (await QueryAsync(db, sql, param)).Select(transform).ToList();

    public static async Task<int> ExecuteAsync(this SqlConnection db, string sql, object? param = null)
    {
        var tx = await PrepararAsync(db);
        return await SqlMapper.ExecuteAsync(db, sql, Parametros(param), tx);
    }

    public static async Task<T> ExecuteScalarAsync<T>(this SqlConnection db, string sql, object? param = null)
    {
        var tx = await PrepararAsync(db);
        return (await SqlMapper.ExecuteScalarAsync<T>(db, sql, Parametros(param), tx))!;
    }

    /// <summary>First column of the first row, or the default of T when there is no row.</summary>
    public static async Task<T> QueryUnoAsync<T>(this SqlConnection db, string sql, object? param = null)
    {
        var tx = await PrepararAsync(db);
        return (await SqlMapper.QueryFirstOrDefaultAsync<T>(db, sql, Parametros(param), tx))!;
    }

    public static Task<T> QuerySoloAsync<T>(this SqlConnection db, string sql, object? param = null)
        => QueryUnoAsync<T>(db, sql, param);

    /// <summary>Reads every row of the reader into a table and closes it.</summary>
    public static async Task<Tabla> CargarTablaAsync(this SqlDataReader rd)
    {
        var t = new Tabla();
        await using (rd)
            while (await rd.ReadAsync())
            {
                var d = new Dictionary<string, object?>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < rd.FieldCount; i++)
                    d[rd.GetName(i)] = await rd.IsDBNullAsync(i) ? null : rd.GetValue(i);
                t.Filas.Add(d);
            }
        return t;
    }
}
