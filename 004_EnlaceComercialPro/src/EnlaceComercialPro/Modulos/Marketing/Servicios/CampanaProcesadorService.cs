/*
 * Runs a hosted loop that, on every cycle, first returns stale recipient reservations to the
 * queue, then picks one due campaign queue and hands it to the WhatsApp or email sending service.
 * Each cycle works inside its own DI scope, so scoped services and connections live only for that
 * pass. ProcesarCicloAsync returns 1 when it handled a queue, whether it succeeded or failed, and
 * 0 when nothing was due. The loop uses that result to decide whether to sleep. A per-key
 * timestamp dictionary, kept across cycles, throttles the reservation sweep.
 */
using System.Collections.Concurrent;
using System.Linq;
using Dapper;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios
{
    public class CampanaProcesadorService : BackgroundService
    {
        /// <summary>
        /// Idle wait between cycles when no queue was due; a cycle that handled a queue loops again
        /// at once.
        /// </summary>
        private static readonly TimeSpan _polling  = TimeSpan.FromSeconds(30);
        /// <summary>
        /// Startup delay before the first cycle; cancelling during it ends the service without
        /// running any cycle.
        /// </summary>
        private static readonly TimeSpan _arranque = TimeSpan.FromSeconds(5);
        /// <summary>
        /// Age a RESERVADO recipient's ULTIMO_INTENTO must pass before the sweep puts it back to
        /// EN_COLA.
        /// </summary>
        private static readonly TimeSpan _cooldown = TimeSpan.FromMinutes(10);

        private readonly IServiceScopeFactory _scopes;
        private readonly ILogger<CampanaProcesadorService> _logger;
        /// <summary>
        /// Last sweep time per key, compared case-insensitively; a missing key reads as
        /// DateTime.MinValue, so the first cycle always sweeps.
        /// </summary>
        private readonly ConcurrentDictionary<string, DateTime> _reencolarCooldown =
            new(StringComparer.OrdinalIgnoreCase);

        public CampanaProcesadorService(IServiceScopeFactory scopes,
                                        ILogger<CampanaProcesadorService> logger)
        {
            _scopes = scopes;
            _logger = logger;
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            _logger.LogInformation("CampanaProcesadorService iniciado.");

            try
            {
                await Task.Delay(_arranque, stoppingToken);
            }
            catch (OperationCanceledException) { return; }

            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    int habiles = 0;
                    using (var scope = _scopes.CreateScope())
                    {
                        var conex = scope.ServiceProvider.GetRequiredService<IConexionMaestra>();
                        // When no master connection is available no cycle runs and habiles stays
                        // 0, so the loop waits the full polling interval.
                        if (conex.HayConexion)
                            habiles += await ProcesarCicloAsync("", stoppingToken);
                    }

                    if (habiles == 0)
                        await Task.Delay(_polling, stoppingToken);
                }
                catch (OperationCanceledException) { break; }
                catch (Exception ex)
                {
                    // Any other error is logged and followed by a 10-second pause, so a persistent
                    // fault does not spin the loop.
                    _logger.LogError(ex, "CampanaProcesadorService: ciclo crítico.");
                    try
                    {
                        await Task.Delay(TimeSpan.FromSeconds(10), stoppingToken);
                    }
                    catch (OperationCanceledException) { break; }
                }
            }

            _logger.LogInformation("CampanaProcesadorService detenido.");
        }

        /// <summary>
        /// Returns 1 when a due queue was found, whether it was processed or failed, and 0 when
        /// none was due. The empresa argument only selects the sweep throttle entry.
        /// </summary>
        private async Task<int> ProcesarCicloAsync(string empresa, CancellationToken ct)
        {
            using var scope = _scopes.CreateScope();
            var conex = scope.ServiceProvider.GetRequiredService<IConexionMaestra>();

            // The sweep runs at most once every three minutes per key; for example, after a sweep
            // at minute 0, cycles skip it until minute 3 has passed.
            if (DateTime.UtcNow - _reencolarCooldown.GetValueOrDefault(empresa, DateTime.MinValue) > TimeSpan.FromMinutes(3))
            {
                try
                {
                    int reenc;
                    // Resets recipients that were reserved but never sent and whose last attempt
                    // is older than ten minutes, clearing INTENTOS so they are retried from
                    // scratch.
                    using (var cxR = conex.AbrirMaestra())
                        reenc = await cxR.ExecuteAsync(
                            "UPDATE CAMPANA_DESTINATARIO SET ESTADO = 'EN_COLA', INTENTOS = 0, ULTIMO_INTENTO = NULL " +
                            "WHERE ESTADO = 'RESERVADO' AND ULTIMO_INTENTO < @umbral AND ENVIADO_AT IS NULL",
                            new { umbral = DateTime.UtcNow.Add(-_cooldown) });
                    if (reenc > 0)
                        _logger.LogWarning("CAMPANA-WDT: {N} destinatario(s) re-encolados por reserva vencida.", reenc);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "CAMPANA-WDT: falló el re-enqueue de reservas vencidas.");
                }
                // The timestamp is updated even when the sweep failed, so a failing sweep is tried
                // again only after the next three-minute window.
                _reencolarCooldown[empresa] = DateTime.UtcNow;
            }

            int empresaId;
            string canal;
            using (var cx = conex.AbrirMaestra())
            {
                // Reads the account row of the first due EN_COLA queue; only EMPRESA_ID and CANAL
                // are used below, and the rest of the row is discarded.
                var fila = (await cx.QueryAsync(
                    "SELECT T.EMPRESA_ID, C.HOST, C.PUERTO, C.USE_SSL, C.USE_START_TLS, C.TIMEOUT_SEG, " +
                    "       C.USUARIO, C.CLAVE_CIFRADA, C.REMITENTE_EMAIL, C.REMITENTE_NOMBRE, " +
                    "       C.CANAL, E.AUTH_USUARIO, C.REQUIERE_APROBACION " +
                    "FROM CAMPANA_COLA T " +
                    "LEFT JOIN CUENTAS_EMPRESA C ON C.EMPRESA_ID = T.EMPRESA_ID " +
                    "LEFT JOIN SMTP_CUENTA     E ON E.CUENTA_ID  = C.CUENTA_CORREO_ID " +
                    "WHERE T.ESTADO = 'EN_COLA' AND T.PROX_EJECUCION <= GETUTCDATE() " +
                    "GROUP BY T.EMPRESA_ID, C.EMPRESA_ID, C.HOST, C.PUERTO, C.USE_SSL, C.USE_START_TLS, C.TIMEOUT_SEG, " +
                    "         C.USUARIO, C.CLAVE_CIFRADA, C.REMITENTE_EMAIL, C.REMITENTE_NOMBRE, " +
                    "         C.CANAL, E.AUTH_USUARIO, C.REQUIERE_APROBACION")).FirstOrDefault();

                // No due queue: return 0 so the caller sleeps for the polling interval.
                if (fila == null) return 0;
                empresaId = (int)fila.EMPRESA_ID;
                // A null CANAL becomes an empty string and therefore takes the email path.
                canal = ((string)fila.CANAL ?? "").ToUpperInvariant();
            }

            try
            {
                if (canal == "WHATSAPP")
                {
                    /* ─────── Ruta WHATSAPP: procesar tandas completas hasta vaciar la cola ─────── */
                    var waSvc = scope.ServiceProvider.GetRequiredService<IWhatsAppCampanasService>();
                    int procesados = 0;
                    // Seeded at 1 so the loop body runs at least once.
                    int restantes = 1;
                    while (restantes > 0 && !ct.IsCancellationRequested)
                    {
                        var r = await waSvc.ProcesarTandaAsync(empresaId);
                        // A failed batch is rethrown so the catch below returns the queue to
                        // EN_COLA.
                        if (!r.Ok) throw new InvalidOperationException(r.Error ?? "Error en tanda WhatsApp");
                        restantes = r.Restantes;
                        /* claim zombie check */
                        using (var cxU = conex.AbrirMaestra())
                            await cxU.ExecuteAsync(
                                "UPDATE CAMPANA_COLA SET ULTIMO_CLAIM = GETUTCDATE() WHERE COLA_ID = @id AND ULTIMO_CLAIM < DATEADD(MINUTE, -10, GETUTCDATE())",
                                new { id = empresaId });
                        if (restantes <= 0) break;
                        procesados++;
                        // The counter rises only after a batch that leaves work pending, so up to
                        // 51 batches run before this cap stops the cycle; the remaining work waits
                        // for a later cycle.
                        if (procesados > 50)
                        {
                            _logger.LogWarning("CAMPANA-WA: límite de 50 tandas alcanzado en este ciclo — cola {Cola}.", empresaId);
                            break;
                        }
                    }

                    // Stopping mid-queue puts the queue back to EN_COLA so a later run resumes it;
                    // in every other case, including hitting the batch cap, only
                    // CONCURRENCIA_ACTUAL is reset.
                    if (restantes > 0 && ct.IsCancellationRequested)
                    {
                        using (var cxU = conex.AbrirMaestra())
                            await cxU.ExecuteAsync(
                                "UPDATE CAMPANA_COLA SET ESTADO='EN_COLA', CONCURRENCIA_ACTUAL=0 WHERE COLA_ID=@id",
                                new { id = empresaId });
                        _logger.LogWarning("CAMPANA-WA: pausada cola {Cola} → EN_COLA (shutdown, {R} restantes).", empresaId, restantes);
                    }
                    else
                    {
                        using (var cxU = conex.AbrirMaestra())
                            await cxU.ExecuteAsync(
                                "UPDATE CAMPANA_COLA SET CONCURRENCIA_ACTUAL=0 WHERE COLA_ID=@id",
                                new { id = empresaId });
                        _logger.LogInformation("CAMPANA-WA: cola {Cola} completada.", empresaId);
                    }
                }
                else
                {
                    var campSvc = scope.ServiceProvider.GetRequiredService<ICampanasService>();
                    // The email path sends the whole queue in one call and reports the sent and
                    // suppressed counts.
                    var r = await campSvc.ProcesarEncoladaAsync(empresaId);
                    if (!r.Ok) throw new InvalidOperationException(r.Error ?? "Error en procesador");
                    _logger.LogInformation("CampanaProcesado → cola {Cola}, enviados {E}, suprimidos {S}",
                        empresaId, r.Enviados, r.Suprimidos);
                }
                // Returning 1 makes the main loop start the next cycle without waiting.
                return 1;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Procesador empresa {Id} canal {Canal} error.", empresaId, canal);
                // Best-effort reset of the queue to EN_COLA with zero concurrency, due again after
                // the polling interval; a failure here is only logged, so the cycle still ends normally.
                try
                {
                    using var cxU = conex.AbrirMaestra();
                    await cxU.ExecuteAsync(
                        "UPDATE CAMPANA_COLA SET ESTADO='EN_COLA', CONCURRENCIA_ACTUAL=0, " +
                        "PROX_EJECUCION = DATEADD(SECOND, @espera, GETUTCDATE()) WHERE COLA_ID=@id",
                        new { id = empresaId, espera = (int)_polling.TotalSeconds });
                }
                catch (Exception ex2)
                {
                    _logger.LogWarning(ex2, "No se pudo devolver la cola {Cola} a EN_COLA.", empresaId);
                }
                // Returns 1 even on error, so the main loop moves on to the next cycle without the
                // polling delay.
                return 1;
            }
        }
    }
}
