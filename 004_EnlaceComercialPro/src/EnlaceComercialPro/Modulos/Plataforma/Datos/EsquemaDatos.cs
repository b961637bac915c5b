/*
 * Answers whether a table, any object or a column exists in the connected SQL Server database,
 * using OBJECT_ID and COL_LENGTH; connection and SQL errors reach the caller.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Metadatos de esquema. Estos métodos deliberadamente NO usan try/catch:
/// silenciarlos devolvería falso ante un fallo de conexión.
/// ExisteTablaAsync y ExisteColumnaAsync aceptan una transacción `tx` (puede ser null).
/// </summary>
public static class EsquemaDatos
{
    /// <summary>
    /// Type 'U' limits the match to user tables, so a view with that name returns false.
    /// </summary>
    public static async Task<bool> ExisteTablaAsync(this IDbConnection db, string tabla, IDbTransaction? tx = null)
        => await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID(@tabla,'U') IS NULL THEN 0 ELSE 1 END", new { tabla }, tx) == 1;

    public static async Task<bool> ExisteObjetoAsync(this IDbConnection db, string objeto)
        => await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID(@objeto) IS NULL THEN 0 ELSE 1 END", new { objeto }) == 1;

    /// <summary>
    /// Because the table is checked first, a column on a view or other non-table object returns
    /// false.
    /// </summary>
    public static async Task<bool> ExisteColumnaAsync(this IDbConnection db, string tabla, string columna, IDbTransaction? tx = null)
        => await db.ExecuteScalarAsync<int>(@"
      IF OBJECT_ID(@tabla,'U') IS NULL SELECT 0
      ELSE IF COL_LENGTH(@tabla, @columna) IS NULL SELECT 0 ELSE SELECT 1", new { tabla, columna }, tx) == 1;
}
