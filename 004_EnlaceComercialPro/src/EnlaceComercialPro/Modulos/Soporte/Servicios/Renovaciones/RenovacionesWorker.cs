/*
 * Runs a periodic refresh of renewal statuses as a hosted background task. It reads its on/off
 * switch and interval from configuration and waits briefly after startup. It then repeatedly
 * resolves IRenovacionesService in a new scope, calls RefrescarEstadosAsync and sleeps for the
 * interval until the host stops.
 */
using Microsoft.Extensions.Hosting;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Renovaciones
{
    /// <summary>Servicio en segundo plano que refresca periódicamente los estados de renovación.</summary>
    public class RenovacionesWorker : BackgroundService
    {
        private readonly IServiceScopeFactory _scopes;
        private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
        private readonly ILogger<RenovacionesWorker> _log;

        public RenovacionesWorker(IServiceScopeFactory scopes,
            Microsoft.Extensions.Configuration.IConfiguration config,
            ILogger<RenovacionesWorker> log)
        {
            _scopes = scopes; _config = config; _log = log;
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            // A missing or non-boolean Renovaciones:Habilitado value counts as disabled, so the
            // worker returns at once and never refreshes.
            if (!bool.TryParse(_config["Renovaciones:Habilitado"], out var activo) || !activo)
            { _log.LogInformation("Worker de renovaciones: deshabilitado en configuración."); return; }

            // Missing, non-numeric, zero or negative values fall back to 30 minutes, so "0" gives
            // 30 and "15" gives 15.
            var minutos = int.TryParse(_config["Renovaciones:IntervaloWorkerMinutos"], out var m) && m > 0 ? m : 30;
            var intervalo = TimeSpan.FromMinutes(minutos);

            try { await Task.Delay(TimeSpan.FromSeconds(20), stoppingToken); } catch (OperationCanceledException) { return; }

            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    // A new scope for each pass lets this long-lived hosted service use scoped
                    // services, which are disposed when the pass ends.
                    using var scope = _scopes.CreateScope();
                    var svc = scope.ServiceProvider.GetRequiredService<IRenovacionesService>();
                    var t = await svc.RefrescarEstadosAsync(stoppingToken);
                    _log.LogInformation("Renovaciones refrescadas: {n} póliza(s) con movimiento.", t);
                }
                catch (OperationCanceledException) { break; }
                catch (Exception ex) { _log.LogError(ex, "Error al refrescar renovaciones."); }

                // The wait starts only after a pass finishes, so passes are spaced by run time
                // plus interval. A failed pass is only logged and retried after the same wait.
                try { await Task.Delay(intervalo, stoppingToken); } catch (OperationCanceledException) { break; }
            }
        }
    }
}
