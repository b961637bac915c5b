/*
 * Keeps manual exclusions that switch off a computed absence, stored in dbo.ExclusionAsistencia.
 * ExcluirAsync inserts a row and IncluirAsync deletes it again. The two range readers return rows
 * whose Fecha lies in an inclusive interval, and the short one returns nothing when the table is
 * missing.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Exclusiones manuales del flag de ausencia calculado.
/// </summary>
public static class ExclusionesDatos
{
    /// <summary>Indica si la tabla de exclusiones existe.</summary>
    public static Task<bool> TablaAsync(IDbConnection db) => db.ExisteTablaAsync("dbo.ExclusionAsistencia");
    /// <summary>(expedienteId, día, clave) de toda exclusión con fecha en el rango.</summary>
    public static async Task<List<(int ExpedienteId, DateTime Fecha, string Clave)>> RangoAsync(IDbConnection db, DateTime ini, DateTime fin)
    {
        // An empty list comes back when the table doesn't exist. Both bounds are inclusive, so a
        // row whose Fecha equals fin is returned.
        if (!await TablaAsync(db)) return [];
        var filas = await db.QueryAsync<(int, DateTime, string)>("""
            SELECT ExpedienteId, Fecha, Clave FROM dbo.ExclusionAsistencia
            WHERE Fecha >= @lunes AND Fecha <= @dom;
            """, new { lunes = ini, dom = fin });
        return filas.ToList();
    }

    /// <summary>(...) con Motivo, Usuario y Creado, para la consulta completa.</summary>
    public static async Task<List<(int ExpedienteId, DateTime Fecha, string Clave, string Motivo, string Usuario, DateTime Creado)>> RangoDetalleAsync(IDbConnection db, DateTime ini, DateTime fin)
    {
        var filas = await db.QueryAsync<(int, DateTime, string, string, string, DateTime)>("""
            SELECT ExpedienteId, Fecha, Clave, Motivo, Usuario, Creado
            FROM dbo.ExclusionAsistencia
            WHERE Fecha >= @ini AND Fecha <= @fin;
            """, new { ini, fin });
        return filas.ToList();
    }

    /// <summary>Revierte una exclusión borrando su fila.</summary>
    public static Task<int> IncluirAsync(IDbConnection db, int expedienteId, DateTime fecha, string clave)
        => db.ExecuteAsync($"DELETE FROM dbo.ExclusionAsistencia WHERE ExpedienteId = @e AND Fecha = @f AND ClaveExcluida = @clave;",
            new { e = expedienteId, f = fecha, clave });

    /// <summary>
    /// Every call inserts a new row, and nothing here checks for an existing exclusion of the same
    /// day and key. A null clave is stored as NULL in Clave but as '' in ClaveExcluida, the column
    /// IncluirAsync matches on when deleting.
    /// </summary>
    public static Task<int> ExcluirAsync(IDbConnection db, int expedienteId, DateTime fecha, string clave, string motivo, string usuario)
        => db.ExecuteAsync("""
            INSERT INTO dbo.ExclusionAsistencia (ExpedienteId, Fecha, Clave, ClaveExcluida, Motivo, Usuario)
            VALUES (@e, @f, @clave, COALESCE(@clave, ''), @m, @u);
            """, new { e = expedienteId, f = fecha, clave, m = motivo, u = usuario });
}
