/*
 * Runs as a hosted loop that waits one minute after startup, then every 24 hours goes through each
 * company database that has staff. For each one it skips the database unless its SAT monitor
 * config is enabled, marks pending receipts and loads the pending list. It then queries the tax
 * authority for each receipt by UUID and overwrites the receipt's status, cancellation status and
 * UTC timestamp only when an answer arrives. Failures are logged per company or per cycle, so only
 * host cancellation ends the loop.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services.Fiscal;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// Monitor SAT de <c>nomina_recibos</c>: cada 24 h re-consulta el estatus SAT de los recibos
/// timbrados pendientes, por UUID, en todas las empresas con personal, y actualiza la
/// columna <c>estatus_sat</c>.
/// </summary>
public sealed partial class NominaRecibosSatMonitor : BackgroundService
{
    /// <summary>
    /// The wait starts after a cycle finishes, so each run begins later by however long the
    /// previous cycle took.
    /// </summary>
    private static readonly TimeSpan Intervalo = TimeSpan.FromHours(24);
    private const int PausaMsDef = 300;        // intervalo entre consultas SAT (ms)
    private readonly IServiceProvider sp;
    private readonly ILogger<NominaRecibosSatMonitor> log;

    public NominaRecibosSatMonitor(IServiceProvider sp, ILogger<NominaRecibosSatMonitor> log)
    { this.sp = sp; this.log = log; }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // Any exception from this delay ends the service, which here means the host stopped during
        // the first minute.
        try
        {
            // Espera de arranque para no competir con el resto del startup.
            await Task.Delay(TimeSpan.FromMinutes(1), stoppingToken);
        }
        catch { return; /* host detenido */ }

        while (!stoppingToken.IsCancellationRequested)
        {
            // An exception escaping a cycle is logged, and the loop still waits and runs again.
            try { await VerificarTodasAsync(stoppingToken); }
            catch (Exception ex) { log.LogError(ex, "Error en ciclo NominaRecibosSatMonitor (estatus SAT)"); }

            try { await Task.Delay(Intervalo, stoppingToken); }
            catch { return; /* host detenido */ }
        }
    }

    /// <summary>Indica si la consulta SAT está habilitada para la base de la empresa.</summary>
    internal static Task<bool> SatVigenteAsync(SqlConnection db) => VigenteAsync(db);

    internal static async Task<bool> VigenteAsync(SqlConnection db)
    {
        // Only the first row's vigente is read, with no ORDER BY; an empty table or a NULL gives
        // null, so the check is false and the company is skipped.
        var vig = await db.QueryFirstOrDefaultAsync<int?>("SELECT TOP 1 vigente FROM sat_monitor_config");
        return vig == 1;
    }

    internal sealed class ReciboPendiente
    {
        public int Id { get; set; }
        public string Uuid { get; set; } = "";
        public string? RfcEmisor { get; set; }
        public string? RfcReceptor { get; set; }
        public decimal? Total { get; set; }
    }

    internal static async Task<int> ConsultarPendientesAsync(
        SqlConnection db, HttpClient http,
        IEnumerable<ReciboPendiente> recibos, int pausaMs,
        ILogger log, CancellationToken ct)
    {
        int corregidos = 0;
        // Counts consecutive queries with no state and resets after any answered one; for results
        // null, null, answer, null it goes 1, 2, 0, 1, so only five unanswered in a row stop the
        // loop.
        int desconocidosSeguidos = 0;
        foreach (var r in recibos)
        {
            if (ct.IsCancellationRequested) break;
            // Skipped receipts are not updated, do not touch the streak and get no pause.
            if (string.IsNullOrWhiteSpace(r.RfcEmisor) || string.IsNullOrWhiteSpace(r.RfcReceptor)) continue;  // sin RFCs no se puede consultar
            if (r.Total == null) continue;                                      // sin total no se puede armar la expresión impresa

            EstatusCfdiSat? res = null;
            try
            {
                res = await SatConsultaCfdi.ConsultarAsync(
                    http, r.RfcEmisor!, r.RfcReceptor!, r.Total.Value, r.Uuid, ct);
            }
            catch (OperationCanceledException) when (ct.IsCancellationRequested)
            {
                break; // apagado: detener sin contar como error
            }
            catch (Exception ex)
            {
                // After a logged exception res stays null, so it counts as unanswered below.
                log.LogWarning(ex, "[NominaSatMonitor] excepción al consultar recibo uuid={Uuid}", r.Uuid);
            }

            if (res == null || string.IsNullOrEmpty(res.Estado))
            {
                // The fifth consecutive miss makes the counter 5, so the loop breaks and the
                // remaining receipts wait for the next cycle.
                if (++desconocidosSeguidos < 5) continue; // no actualizar si estatus desconocido
                log.LogWarning("[NominaSatMonitor] 5 consultas seguidas sin estatus SAT; se suspende el ciclo");
                break;
            }
            desconocidosSeguidos = 0;

            var estado = res.Estado.Trim();
            // Values are cut to 30 and 300 characters before writing; an empty or null
            // cancellation status is stored as NULL.
            if (estado.Length > 30) estado = estado[..30];

            var estatusCanc = string.IsNullOrEmpty(res.EstatusCancelacion) ? null
                : (res.EstatusCancelacion.Length > 300 ? res.EstatusCancelacion[..300] : res.EstatusCancelacion);

            await db.ExecuteAsync(
                "UPDATE nomina_recibos SET estatus_sat=@e, estatus_cancelacion=@c, estatus_sat_at=SYSUTCDATETIME() WHERE id=@id",
                new { e = estado, c = estatusCanc, id = r.Id });
            corregidos++;

            // The pause follows only an update; unanswered queries move on without waiting.
            if (pausaMs > 0) await Task.Delay(pausaMs, ct); // intervalo entre consultas SAT
        }
        return corregidos;
    }

    private async Task VerificarTodasAsync(CancellationToken ct)
    {
        using var scope = sp.CreateScope();
        var personal = scope.ServiceProvider.GetRequiredService<PersonalBases>();
        // One scope and one client with a 30-second timeout serve every company in the cycle,
        // while each company gets its own connection.
        using var http = scope.ServiceProvider.GetRequiredService<IHttpClientFactory>().CreateClient("sat");
        http.Timeout = TimeSpan.FromSeconds(30);

        foreach (var (empresaId, cadena) in personal.ConPersonal())
        {
            if (ct.IsCancellationRequested) break;
            var empresa = new { EmpresaId = empresaId };
            try
            {
                using var db = new SqlConnection(cadena);
                await db.OpenAsync(ct);

                // continue still disposes the connection through the using declaration.
                if (!await VigenteAsync(db)) continue;

                // A marking failure is only logged, and the receipts already pending are still
                // queried.
                try
                {
                    // Pendientes del mismo RFC comercial de la empresa.
                    await RecibosSatDatos.MarcarPendientesAsync(db, personal.ComercialMismoRfc(empresaId), 30);
                }
                catch (Exception exMarcado)
                {
                    log.LogWarning(exMarcado, "[NominaSatMonitor] empresa {EmpresaId}: no se pudieron marcar los recibos pendientes", empresa.EmpresaId);
                }

                // The list is fully read before the SAT calls start and reuse the same connection.
                var lista = (await RecibosSatDatos.PendientesAsync<ReciboPendiente>(db, 200)).ToList();
                if (lista.Count == 0) continue;

                int cambios = await ConsultarPendientesAsync(db, http, lista, PausaMsDef, log, ct);
                if (cambios > 0)
                    log.LogInformation("[NominaSatMonitor] empresa {EmpresaId}: {Cambios} recibos con estatus SAT actualizado", empresa.EmpresaId, cambios);
            }
            catch (Exception ex) when (!ct.IsCancellationRequested)
            {
                // El ciclo no se detiene: se registra y se continúa con la siguiente empresa.
                log.LogError(ex, "[NominaSatMonitor] error al verificar la empresa {EmpresaId}", empresa.EmpresaId);
            }
        }
    }
}
