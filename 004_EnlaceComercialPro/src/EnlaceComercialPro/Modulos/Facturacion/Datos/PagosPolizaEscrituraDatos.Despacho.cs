/*
 * Written from Despacho.DatosTms.cs (AccionConIdLargoAsync, ComprobarIdLargoAsync): release of the sync lock of one journal entry (the session
 * application lock on RecursoSincronizar, as FacturasCandadoDatos releases its own), and whether the
 * entry is marked synchronized already (accPoliza.SynchronizedOn, as ContabilidadController reads it).
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static partial class PagosPolizaEscrituraDatos
{
    public static Task SoltarCandadoSincronizarAsync(IDbConnection db, long polizaId) =>
        db.ExecuteAsync(
            "EXEC sp_releaseapplock @Resource=@res, @LockOwner='Session'",
            new { res = RecursoSincronizar(polizaId) });

    public static async Task<bool> YaSincronizadaAsync(IDbConnection db, long polizaId) =>
        await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM accPoliza WHERE PolizaID = @pid AND DeletedOn IS NULL AND SynchronizedOn IS NOT NULL",
            new { pid = polizaId }) != 0;
}
