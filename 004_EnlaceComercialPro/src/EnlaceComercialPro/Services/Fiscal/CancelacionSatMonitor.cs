/*
 * Runs a hosted loop that waits three minutes after start, then repeats a pass every three hours.
 * Each pass walks every company endpoint in the bridge registry, opens that company's database,
 * and checks up to 200 recent CFDIs against SAT through one shared HTTP client. When SAT reports a
 * CFDI as Cancelado, the job posts its id to that company's bridge to mark it, and every check is
 * written to an audit table. Failures are contained at each level: a CFDI's error goes into its
 * log row, a failing company is logged and skipped, and a failing pass is logged before the next
 * wait.
 */
using System.Net.Http.Json;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services.Fiscal;

/// <summary>
/// Job de fondo que monitorea el estatus de cancelación en SAT de los CFDI
/// emitidos pendientes de cancelación.
///
/// Este servicio corre cada 3h y, por cada empresa con bridge activo,
/// consulta el estatus en SAT de sus CFDIs candidatos. Si SAT reporta
/// Estado="Cancelado", pide al bridge marcar la cancelación.
/// </summary>
public sealed class CancelacionSatMonitor : BackgroundService
{
    private readonly IServiceProvider _sp;
    private readonly ILogger<CancelacionSatMonitor> _log;

    // Cadencia del monitor: cada 3 h.
    private static readonly TimeSpan Intervalo = TimeSpan.FromHours(3);

    public CancelacionSatMonitor(IServiceProvider sp, ILogger<CancelacionSatMonitor> log)
    {
        _sp = sp;
        _log = log;
    }

    /// <summary>
    /// A pass that throws never stops the loop. Only cancellation of stoppingToken ends it, either
    /// during the start delay (return) or during the interval wait (break).
    /// </summary>
    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // Espera inicial para no competir con la inicialización del arranque.
        try { await Task.Delay(TimeSpan.FromMinutes(3), stoppingToken); }
        catch (TaskCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try { await RevisarTodasAsync(stoppingToken); }
            catch (Exception ex) { _log.LogError(ex, "[CancelacionSatMonitor] Error en ciclo"); }

            try   { await Task.Delay(Intervalo, stoppingToken); }
            catch (TaskCanceledException) { break; }
        }
    }

    /// <summary>
    /// Itera todas las empresas conocidas en el registry y, por cada una con
    /// bridge activo, revisa estatus contra SAT para sus CFDIs pendientes.
    /// Retorna el total de CFDIs marcados como cancelados en esta pasada.
    /// </summary>
    public async Task<int> RevisarTodasAsync(CancellationToken ct, string? soloEmpresa = null)
    {
        using var scope = _sp.CreateScope();
        var registry    = scope.ServiceProvider.GetRequiredService<BridgePoolRegistry>();
        var ctx         = scope.ServiceProvider.GetRequiredService<ICompanyContext>();
        var bridgeFactory = scope.ServiceProvider.GetRequiredService<BridgeHttpClientFactory>();

        var factory = scope.ServiceProvider.GetRequiredService<IHttpClientFactory>();
        // One client with a 30-second timeout serves every SAT query in this pass and is disposed
        // when the pass ends.
        using var http = factory.CreateClient("SatVerifica");
        http.Timeout = TimeSpan.FromSeconds(30);

        var total = 0;
        foreach (var ep in registry.GetAll())
        {
            if (ct.IsCancellationRequested) break;
            // When soloEmpresa is given, only the company whose id matches it case-insensitively
            // is checked. When it is null, all companies are checked.
            if (soloEmpresa is not null && !string.Equals(ep.EmpresaId, soloEmpresa, StringComparison.OrdinalIgnoreCase)) continue;

            string conn;
            // A company is skipped without any log entry when its connection string can't be
            // resolved, is blank, or points at the invalid-tenant sentinel data source.
            try { conn = ctx.GetConnectionStringFor(ep.EmpresaId); }
            catch { continue; }
            if (string.IsNullOrWhiteSpace(conn) || conn.Contains(CompanyContext.INVALID_TENANT_SENTINEL_DATASOURCE, StringComparison.OrdinalIgnoreCase))
                continue;

            try
            {
                // A company that throws adds nothing to total, and the remaining companies still
                // run.
                total += await RevisarUnaEmpresaAsync(conn, ep, bridgeFactory, http, ct);
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "[CancelacionSatMonitor] empresa {Empresa} falló", ep.EmpresaId);
            }
        }
        return total;
    }

    private async Task<int> RevisarUnaEmpresaAsync(string conn, BridgePoolRegistry.BridgeEndpoint ep,
        BridgeHttpClientFactory bridgeFactory, HttpClient http, CancellationToken ct)
    {
        using var cn = new SqlConnection(conn);
        await cn.OpenAsync(ct);

        // Asegurar columnas (por si la BD es vieja).
        var colExists = await cn.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM sys.columns WHERE object_id = OBJECT_ID(N'dbo.Fiscal_Cfdi') AND name = N'CancelacionFiscalSolicitada'");
        // Returning 0 before the candidate query keeps databases lacking
        // CancelacionFiscalSolicitada out of the pass instead of failing on that query.
        if (colExists == 0) return 0; // BD sin la columna → no aplica

        // Candidates are at most 200 CFDIs per company per pass, stamped within the last 30 days
        // (UTC), not yet flagged as cancellation requested, ordered newest first.
        var candidatos = (await cn.QueryAsync<(long Id, string Uuid, decimal Total, string RfcEmisor, string RfcReceptor)>(@"
SELECT TOP 200 c.Id, c.Uuid, c.Total, c.RfcEmisor, c.RfcReceptor
FROM   dbo.Fiscal_Cfdi c
WHERE  c.TipoCfdi NOT LIKE '%Cancel%'
  AND  ISNULL(c.CancelacionFiscalSolicitada, 0) = 0
  AND  c.FechaTimbrado > DATEADD(day, -30, GETUTCDATE())
  AND  c.XmlText LIKE '%CancelableSAT=" + @"""Parcialidades""%'
ORDER  BY c.FechaTimbrado DESC")).ToList();

        var marcados = 0;
        foreach (var cfdi in candidatos)
        {
            if (ct.IsCancellationRequested) break;

            // If the SAT query throws, sat stays null and err holds only the exception type name,
            // so that log row has null SAT fields.
            EstatusCfdiSat? sat = null;
            string? err = null;
            try
            {
                sat = await SatConsultaCfdi.ConsultarAsync(
                    http, cfdi.RfcEmisor, cfdi.RfcReceptor, cfdi.Total, cfdi.Uuid, ct);
            }
            catch (Exception ex) { err = $"exc:{ex.GetType().Name}"; }

            bool marcado = false;
            // Only an Estado of Cancelado, compared case-insensitively, triggers the bridge call.
            // Any other state is only logged.
            if (sat is not null && sat.Estado.Equals("Cancelado", StringComparison.OrdinalIgnoreCase))
            {
                try
                {
                    using var bridge = bridgeFactory.CreateForEndpoint(ep, TimeSpan.FromSeconds(30));
                    var body = new StringContent(
                        $$"""{"ce_cfdi_id":{{cfdi.Id}},"reason":"M2:cancelacion-2pasos-plazo-aprobada-por-sat"}""",
                        System.Text.Encoding.UTF8, "application/json");
                    var resp = await bridge.PostAsync("cfdis/marcar-cancelacion-sat", body, ct);
                    var txt  = await resp.Content.ReadAsStringAsync(ct);
                    // Success needs both a 2xx status and the literal text "ok":true in the body.
                    // A 2xx response without that text still counts as bridge-no-ok.
                    marcado  = resp.IsSuccessStatusCode && txt.Contains("\"ok\":true");
                    if (!marcado) err = "bridge-no-ok";
                }
                catch (Exception ex) { err = $"bridge-exc:{ex.GetType().Name}"; }
            }

            // Auditoría: escribimos cada intento para que el operador pueda
            // diferenciar "SAT lo aprobó" de "el monitor revisó y SAT dijo que
            // aún no", incluidas las consultas fallidas.
            await cn.ExecuteAsync(@"
INSERT INTO cont.Fiscal_Cancelacion_Monitor_Log
    (CfdiId, Uuid, EstadoSat, EstatusCancelacion, EsCancelable, Marcado, ErrorMsg)
VALUES (@id, @uuid, @estado, @estCan, @esCan, @aplicada, @error);",
                new {
                    id       = cfdi.Id,
                    uuid     = cfdi.Uuid,
                    estado   = sat?.Estado,
                    estCan   = sat?.EstatusCancelacion,
                    esCan    = sat?.EsCancelable,
                    aplicada = marcado ? 1 : 0,
                    error    = err is null ? null : (err.Length > 500 ? err[..500] : err)
                });

            if (marcado) marcados++;
            // The pause follows every candidate, marked or not, so 200 candidates take at least 70
            // seconds per company. Cancellation during the pause throws up to the per-company
            // catch in RevisarTodasAsync.
            await Task.Delay(TimeSpan.FromMilliseconds(350), ct); // ~2.8 req/s aprox
        }

        // Resumen INFO solo cuando hay marcados (no llenar logs en estado silencioso).
        if (marcados > 0)
            _log.LogInformation("[CancelacionSatMonitor] {Empresa}: {N} CFDIs marcados como cancelados en SAT",
                ep.EmpresaId, marcados);
        return marcados;
    }
}
