/*
 * Copies one accounting entry (accPoliza) into the accounting database, as FacturasSDKController.PolizaSdk
 * asks for it, written from that caller. An entry already marked SynchronizedOn answers
 * YaSincronizada; otherwise the cross-database statement runs and, when it gives the accounting
 * entry, SynchronizedOn is marked. That statement is not in the source: CrossDbSyncSql is a
 * compile-only stand-in (""), so the copy fails here and the caller gets the error.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

internal static class CrossDbSyncService
{
    internal sealed record Resultado(bool Ok, bool YaSincronizada, long? ContabPolizaId, string? Folio, string? Guid, int HttpStatusHint, string? Error);

    public static async Task<Resultado> SincronizarPolizaAsync(string connectionString, long polizaId, ILogger logger, string? usuario)
    {
        await using var cn = new SqlConnection(connectionString);
        await cn.OpenAsync();
        var marca = await cn.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT PolizaID, SynchronizedOn FROM accPoliza WHERE PolizaID = @pid AND DeletedOn IS NULL", new { pid = polizaId });
        if (marca is null) return new(false, false, null, null, null, 404, "Póliza no encontrada.");
        if (marca.SynchronizedOn is not null) return new(false, true, null, null, null, 200, null);
        try
        {
            var copia = await cn.QueryFirstOrDefaultAsync<dynamic>(CrossDbSyncSql.CopiarPoliza, new { pid = polizaId, usuario });
            if (copia is null) return new(false, false, null, null, null, 502, "La base contable no devolvió la póliza.");
            await cn.ExecuteAsync("UPDATE accPoliza SET SynchronizedOn = GETDATE() WHERE PolizaID = @pid", new { pid = polizaId });
            return new(true, false, (long?)copia.ContabPolizaId, (string?)copia.Folio, (string?)copia.Guid, 200, null);
        }
        catch (Exception ex)
        {
            logger.LogWarning(ex, "Copia de la póliza {PolizaId} a contabilidad fallida", polizaId);
            return new(false, false, null, null, null, 500, ex.Message);
        }
    }
}

/* Compile-only stand-in: this statement is not in the source; it answers "". */
internal static class CrossDbSyncSql
{
    internal static string CopiarPoliza => "";
}

// The per-entry sync steps of FacturasSDKController.GenerarPolizas: the entry lock (sp_getapplock, as PolizaSdk's),
// the already-synced mark and the copy of CrossDbSyncService.
internal static class CrossDbPolizaSync
{
    public static Task<int> TryLockAsync(SqlConnection cn, long polizaId)
        => Controllers.FacturasSdkPolizaConexion.AdquirirBloqueoPolizaAsync(cn, polizaId);

    public static Task LiberarLockAsync(SqlConnection cn, long polizaId)
        => Controllers.FacturasSdkPolizaConexion.LiberarBloqueoPolizaAsync(cn, polizaId);

    public static async Task<bool> YaSincronizadaAsync(SqlConnection cn, long polizaId)
        => await cn.ExecuteScalarAsync<DateTime?>(
            "SELECT SynchronizedOn FROM accPoliza WHERE PolizaID = @pid AND DeletedOn IS NULL", new { pid = polizaId }) is not null;

    public static Task<CrossDbSyncService.Resultado> SincronizarAsync(string connectionString, long polizaId, ILogger logger, string? usuario)
        => CrossDbSyncService.SincronizarPolizaAsync(connectionString, polizaId, logger, usuario);
}
