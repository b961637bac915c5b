/*
 * Application locks (sp_getapplock) of the Carta Porte writes, written from their callers:
 * a session lock on its own connection for the document creators (CrearDoc, Sustituir) and a
 * transaction lock for the plate and location saves. A negative answer means not granted.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

internal static class CartaPorteCandados
{
    internal static Task<int> TomarSesionAsync(IDbConnection db, string recurso)
        => db.ExecuteScalarAsync<int>(
            "DECLARE @r int; EXEC @r = sp_getapplock @Resource=@recurso, @LockMode='Exclusive', @LockOwner='Session', @LockTimeout=0; SELECT @r;",
            new { recurso });

    internal static Task LiberarSesionAsync(IDbConnection db, string recurso)
        => db.ExecuteAsync("EXEC sp_releaseapplock @Resource=@recurso, @LockOwner='Session';", new { recurso });

    internal static async Task TomarTransaccionAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
    {
        var r = await db.ExecuteScalarAsync<int>(
            "DECLARE @r int; EXEC @r = sp_getapplock @Resource=@recurso, @LockMode='Exclusive', @LockOwner='Transaction', @LockTimeout=@esperaMs; SELECT @r;",
            new { recurso, esperaMs }, tx);
        if (r < 0) throw new InvalidOperationException("No se obtuvo el candado " + recurso + ".");
    }
}
