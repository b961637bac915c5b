/*
 * Written from its caller (ExpedientesRecibosSatController): the SAT check of an employee's payroll
 * receipts. The cloud plugin that licenses it is checked by PluginCloudDisponibleAsync; its licence
 * is not in the source, so the check refuses (no plugin is available). VerificarRecibosSatAsync asks
 * the SAT for each receipt's status (SatConsultaCfdi) with the issuer, receiver and total stored in
 * dbo.NominasSat and records it in Estado (1 valid, 2 cancelled); it returns how many got an answer.
 */
using Dapper;
using EnlaceComercialPro.Services.Fiscal;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public static class NominaDatos
{
    public enum CloudPluginId { RecibosSat }

    public enum OrigenVerificacionSat { Expediente }

    /// <summary>Stand-in for the cloud-plugin licence check: it refuses.</summary>
    public static Task<bool> PluginCloudDisponibleAsync(SqlConnection db, CloudPluginId plugin) => Task.FromResult(false);

    public static async Task<int> VerificarRecibosSatAsync(SqlConnection db, HttpClient http,
        IEnumerable<NominaRecibosSatMonitor.GrupoEmp> recibos, OrigenVerificacionSat origen, ILogger log, CancellationToken ct)
    {
        var respondidos = 0;
        foreach (var r in recibos)
        {
            if (ct.IsCancellationRequested) break;
            var d = await db.QueryFirstOrDefaultAsync<(string? Emisor, string? Receptor, decimal? Total)>(
                @"SELECT RfcPatron, RfcReceptor,
                         ISNULL(TotalPercepciones, 0) + ISNULL(TotalOtrosPagos, 0) - ISNULL(TotalDeducciones, 0)
                    FROM dbo.NominasSat WHERE UUID = @uuid", new { uuid = r.UUID });
            if (string.IsNullOrWhiteSpace(d.Emisor) || string.IsNullOrWhiteSpace(d.Receptor) || d.Total is null) continue;
            EstatusCfdiSat? res;
            try { res = await SatConsultaCfdi.ConsultarAsync(http, d.Emisor, d.Receptor, d.Total.Value, r.UUID, ct); }
            catch (Exception ex) when (ex is not OperationCanceledException)
            {
                log.LogWarning(ex, "Verificación SAT ({Origen}) sin respuesta para {Uuid}", origen, r.UUID);
                continue;
            }
            var estado = res?.Estado?.Trim() switch
            {
                "Vigente" => 1,
                "Cancelado" => 2,
                _ => 0
            };
            if (estado == 0) continue;
            await db.ExecuteAsync("UPDATE dbo.NominasSat SET Estado = @estado WHERE UUID = @uuid", new { estado, uuid = r.UUID });
            respondidos++;
        }
        return respondidos;
    }
}
