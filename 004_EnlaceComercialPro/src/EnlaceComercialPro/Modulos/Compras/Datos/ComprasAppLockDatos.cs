/*
 * Takes and releases a shared SQL Server application lock named by recurso, waiting up to 600000
 * ms to get it.
 */
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static class ComprasAppLockDatos
{
    /// <summary>
    /// The session owns the lock, so it lasts until LiberarAsync runs on this same connection or
    /// the connection closes.
    /// </summary>
    public static Task<int> TomarAsync(System.Data.IDbConnection db, string recurso)
        => db.ExecuteScalarAsync<int>(@"DECLARE @r int; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Shared', @LockOwner = 'Session', @LockTimeout = 600000; SELECT @r;", new { res = recurso }, commandTimeout: 0);

    public static Task<int> LiberarAsync(System.Data.IDbConnection db, string recurso)
        => db.ExecuteAsync(@"EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session';", new { res = recurso });
}
