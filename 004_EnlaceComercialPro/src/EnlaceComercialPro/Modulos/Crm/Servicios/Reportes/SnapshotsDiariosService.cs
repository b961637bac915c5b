/*
 * Runs a hosted loop that first waits one minute. It then generates today's pipeline snapshot
 * once, and again each day at 02:00 UTC. Each run resolves its services from a fresh DI scope.
 * Failures are logged and never end the loop, while cancellation during any wait stops it.
 */
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;

/// <summary>
/// Corre dentro del proceso web y genera el snapshot diario del pipeline a la hora fijada.
/// </summary>
public class SnapshotsDiariosService : BackgroundService
{
    private readonly IServiceScopeFactory _scopes;
    private readonly ILogger<SnapshotsDiariosService> _logger;
    private static readonly TimeSpan _esperaInicial = TimeSpan.FromMinutes(1);
    private static readonly TimeOnly _horaEjecucion = new(2, 0); // 02:00 UTC

    public SnapshotsDiariosService(IServiceScopeFactory scopes, ILogger<SnapshotsDiariosService> logger)
    {
        _scopes = scopes;
        _logger = logger;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation("SnapshotsDiariosService iniciado");
        try
        {
            await Task.Delay(_esperaInicial, stoppingToken);
        }
        catch (OperationCanceledException)
        {
            // Stopping during the start-up delay exits before any snapshot is generated.
            return;
        }

        // Al iniciar, generar el snapshot del día
        await GenerarSiFaltaAsync();

        // Loop continuo: espera hasta la siguiente hora de ejecución
        while (!stoppingToken.IsCancellationRequested)
        {
            var ahora = DateTime.UtcNow;
            // At 01:30 UTC the target is 02:00 the same day. At 09:15 it has passed, so it becomes
            // 02:00 the next day, 16h45m away.
            var proxima = new DateTime(ahora.Year, ahora.Month, ahora.Day, _horaEjecucion.Hour, _horaEjecucion.Minute, 0, DateTimeKind.Utc);
            if (proxima <= ahora) proxima = proxima.AddHours(24); // siguiente día si ya pasó
            var espera = proxima - ahora;
            // Waits over 20h occur only between 02:00 and 06:00. At 03:00, for example, 23h is cut
            // to 12h, giving an extra run at 15:00 before the 02:00 one.
            if (espera > TimeSpan.FromHours(20)) espera = TimeSpan.FromHours(12); // guardia: snapshot cada 12h máx si algo raro

            try
            {
                await Task.Delay(espera, stoppingToken);
            }
            catch (OperationCanceledException)
            {
                break;
            }
            // The delay can finish just as stopping is requested, and this check avoids starting a
            // run then.
            if (stoppingToken.IsCancellationRequested) break;

            try
            {
                await GenerarSiFaltaAsync();
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error generando snapshot diario");
            }
        }

        _logger.LogInformation("SnapshotsDiariosService detenido");
    }

    private async Task GenerarSiFaltaAsync()
    {
        try
        {
            // Services resolved from this scope are disposed when the run ends, rather than held
            // for the host's lifetime.
            using var scope = _scopes.CreateScope();
            var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
            var reportes = scope.ServiceProvider.GetRequiredService<IReportesAvanzadosService>();

            // Without a CRM connection the snapshot is skipped and only the debug message is
            // logged.
            if (db.HayConexionCrm)
            {
                try
                {
                    await reportes.GenerarSnapshotHoyAsync();
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Error generando snapshot del día");
                }
            }

            _logger.LogDebug("Revisión del snapshot diario terminada");
        }
        catch (Exception ex)
        {
            // Catches failures in creating the scope or resolving services, which the inner catch
            // does not cover.
            _logger.LogWarning(ex, "Error preparando el snapshot diario");
        }
    }
}
