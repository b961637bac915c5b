/*
 * Copy of one accounting entry into the accounting database, in the result form of this module
 * (CrossDbSyncResult); written from its caller. The copy itself is Facturacion's CrossDbSyncService
 * (its statement is not in the source, so the copy fails here and the caller gets the error).
 */
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

internal static class PolizaCrossDbSync
{
    public static async Task<CrossDbSyncResult> SincronizarAsync(string connectionString, long polizaId, ILogger logger, string? usuario)
    {
        var r = await CrossDbSyncService.SincronizarPolizaAsync(connectionString, polizaId, logger, usuario);
        if (r.YaSincronizada) return CrossDbSyncResult.Already($"La póliza {polizaId} ya está sincronizada.");
        if (!r.Ok) return CrossDbSyncResult.Fail(r.Error ?? "No se pudo sincronizar la póliza.", r.HttpStatusHint);
        int.TryParse(r.Folio, out var folio);
        return new CrossDbSyncResult { Ok = true, ContabPolizaId = (int?)r.ContabPolizaId, Folio = folio, Guid = r.Guid, HttpStatusHint = 200 };
    }
}
