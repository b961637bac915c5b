/*
 * Database helpers of this generation (written from CentrosTrabajoController): whether a table
 * exists, and an application lock held by the caller's transaction (sp_getapplock; a result below
 * zero means the lock was not granted).
 */
using System.Data;
using Dapper;

namespace SynoBex.Data.Sql;

public static class DbSql
{
    public static async Task<bool> TableExistsAsync(IDbConnection db, string tabla) =>
        await db.ExecuteScalarAsync<int?>("SELECT CASE WHEN OBJECT_ID(@tabla,'U') IS NULL THEN 0 ELSE 1 END", new { tabla }) == 1;

    public static Task<int> BloqueoAplicacionAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs) =>
        EnlaceComercialPro.Modulos.Plataforma.Datos.CandadosDatos.TomarAsync(db, tx, recurso, esperaMs);
}
