/*
 * Serialises the driver-app user creation for one user name: an exclusive application lock owned
 * by the caller's transaction. Written from its caller, AccesoAppChofer.ActivarAsync.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class AppChoferBloqueo
{
    public static async Task BloquearUsuarioAppAsync(this IDbConnection db, IDbTransaction tx, string recurso, int timeoutMs)
    {
        var rc = await db.ExecuteScalarAsync<int>(
            "DECLARE @rc int; EXEC @rc = sp_getapplock @Resource = @r, @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = @t; SELECT @rc;",
            new { r = recurso, t = timeoutMs }, transaction: tx);
        if (rc < 0) throw new TimeoutException("No se obtuvo el bloqueo de " + recurso + " (" + rc + ").");
    }
}
