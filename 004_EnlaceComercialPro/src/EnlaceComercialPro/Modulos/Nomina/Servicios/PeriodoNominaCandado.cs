/*
 * A payroll period's state and its change lock, read from dbo.PeriodoOrdinario (Estado 1 = posted,
 * Bloqueado, Legado) and held as an application lock per period: owned by the caller's
 * transaction when one is given, else by the session. Written from its callers (PeriodoNomina).
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class PeriodoNominaCandado
{
    private static string Recurso(int idPeriodo) => $"nomina-periodo:{idPeriodo}";
    private static string Dueno(SqlTransaction? tx) => tx is null ? "Session" : "Transaction";

    /// <summary>Estado del período; -1 si no existe.</summary>
    internal static Task<int> LeerEstadoAsync(SqlConnection db, int idPeriodo, SqlTransaction? tx = null)
        => db.ExecuteScalarAsync<int>(
            "SELECT ISNULL((SELECT ISNULL(Estado,0) FROM dbo.PeriodoOrdinario WHERE Id=@p), -1)",
            new { p = idPeriodo }, tx);

    internal static Task<int> ObtenerEstadoAsync(SqlConnection db, SqlTransaction? tx, int idPeriodo)
        => LeerEstadoAsync(db, idPeriodo, tx);

    internal static Task<int> LeerBloqueadoAsync(SqlConnection db, int idPeriodo)
        => db.ExecuteScalarAsync<int>(
            "SELECT ISNULL((SELECT CAST(ISNULL(Bloqueado,0) AS int) FROM dbo.PeriodoOrdinario WHERE Id=@p), 0)",
            new { p = idPeriodo });

    /// <summary>Los períodos heredados (Legado) no llevan candado.</summary>
    internal static async Task<bool> OmitirCandadoAsync(SqlConnection db, int idPeriodo, SqlTransaction? tx = null)
        => await db.ExecuteScalarAsync<int>(
            "SELECT ISNULL((SELECT CAST(ISNULL(Legado,0) AS int) FROM dbo.PeriodoOrdinario WHERE Id=@p), 0)",
            new { p = idPeriodo }, tx) == 1;

    /// <summary>
    /// Toma el candado y devuelve 0 si el período se puede cambiar; 1 si está afectado, 2 si otra
    /// operación tiene el candado, -1 si el período no existe.
    /// </summary>
    internal static Task<int> AdquirirAsync(SqlConnection db, int idPeriodo, SqlTransaction? tx = null)
        => db.ExecuteScalarAsync<int>(
            @"DECLARE @r int;
              EXEC @r = sys.sp_getapplock @Resource=@res, @LockMode='Exclusive', @LockOwner=@own, @LockTimeout=10000;
              IF @r < 0 SELECT 2
              ELSE SELECT ISNULL((SELECT CASE WHEN Estado = 1 THEN 1 ELSE 0 END FROM dbo.PeriodoOrdinario WHERE Id=@p), -1)",
            new { res = Recurso(idPeriodo), own = Dueno(tx), p = idPeriodo }, tx);

    internal static Task<int> LiberarAsync(SqlConnection db, int idPeriodo, SqlTransaction? tx = null)
        => db.ExecuteAsync(
            @"IF APPLOCK_MODE('public', @res, @own) <> 'NoLock'
                EXEC sys.sp_releaseapplock @Resource=@res, @LockOwner=@own",
            new { res = Recurso(idPeriodo), own = Dueno(tx) }, tx);
}
