using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>Short names the module's data classes use on a connection (written from their callers).</summary>
public static class ConexionDatos
{
    public static Task<int> Ejecutar(this IDbConnection db, string sql, object? param = null, IDbTransaction? tx = null)
        => db.ExecuteAsync(sql, param, tx);

    public static async Task<object?> ConsultarUno(this IDbConnection db, string sql, object? param = null)
        => await db.QueryFirstOrDefaultAsync(sql, param);

    public static Task<bool> ExisteTabla(this IDbConnection db, string tabla) => db.ExisteTablaAsync(tabla);

    /// <summary>Runs an idempotent CREATE script of one of the module's own tables.</summary>
    public static async Task<bool> EnsureTableAsync(this IDbConnection db, string ddl)
    {
        await db.ExecuteAsync(ddl);
        return true;
    }
}
