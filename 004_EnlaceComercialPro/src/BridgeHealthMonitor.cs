/*
 * Runs as a hosted background loop that waits 30 seconds, then every 600 seconds probes each
 * endpoint from BridgePoolRegistry with a loopback TCP connect. Each probe result updates a
 * per-EmpresaId count of consecutive failures, and that count decides when the registry is told an
 * endpoint is unhealthy. Any success resets the count and marks the endpoint healthy. If any probe
 * fails in a cycle, the loop starts every stopped Windows service whose name matches the bridge
 * naming rules. Errors in a cycle are logged so the loop keeps running until the host stops.
 */
using System.ServiceProcess;
using EnlaceComercialPro.Services;

/// <summary>
/// Background service que verifica periódicamente la salud de todos los bridges SDK.
/// Si un bridge no responde al TCP check y el servicio Windows está detenido, lo reinicia automáticamente.
/// </summary>
internal sealed class BridgeHealthMonitor : BackgroundService
{
    /// <summary>
    /// Matched against service names by exact equality, while BridgeProcessPrefix is matched as a
    /// leading prefix in RestartStoppedBridgeServices.
    /// </summary>
    private const string BridgeServicePrefix = "EnlaceComercialPro_SDK";
    private const string BridgeProcessPrefix = "ECP_Bridge_";
    private const int MaxFailuresBeforeUnhealthy = 2;
    private const int HealthCheckIntervalSeconds = 600;

    private readonly BridgePoolRegistry _registry;
    private readonly ILogger<BridgeHealthMonitor> _logger;

    /// <summary>
    /// Contador de fallos consecutivos de TCP check por empresaId.
    /// Se reinicia a 0 al confirmar que el bridge responde.
    /// </summary>
    private readonly Dictionary<string, int> _consecutiveFailures = new(StringComparer.OrdinalIgnoreCase);

    public BridgeHealthMonitor(BridgePoolRegistry registry, ILogger<BridgeHealthMonitor> logger)
    {
        _registry = registry;
        _logger = logger;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // Espera inicial para que los servicios arranquen completamente
        try { await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken); }
        catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try { await CheckAllBridgesAsync(stoppingToken); }
            catch (Exception ex) { _logger.LogError(ex, "[BridgeMonitor] Error inesperado en ciclo de health check"); }

            try { await Task.Delay(TimeSpan.FromSeconds(HealthCheckIntervalSeconds), stoppingToken); }
            catch (OperationCanceledException) { break; }
        }
    }

    private async Task CheckAllBridgesAsync(CancellationToken ct)
    {
        var bridges = _registry.GetAll();
        bool anyUnhealthy = false;

        foreach (var bridge in bridges)
        {
            // Probes run one after another, so each unreachable bridge can add about 2 seconds to
            // a cycle.
            var isHealthy = await ProbeTcpAsync(bridge.Port, ct);
            if (isHealthy)
            {
                _consecutiveFailures[bridge.EmpresaId] = 0;
                _registry.MarkHealthy(bridge.EmpresaId);
            }
            else
            {
                anyUnhealthy = true;
                // Example: failures in two cycles give counts 1 then 2. At 2 the bridge is marked
                // unhealthy, and each further failed cycle marks it again with the higher count.
                var count = _consecutiveFailures.TryGetValue(bridge.EmpresaId, out var prev) ? prev + 1 : 1;
                _consecutiveFailures[bridge.EmpresaId] = count;

                // Solo marcar unhealthy tras MaxFailuresBeforeUnhealthy fallos consecutivos
                // (evita marcar unhealthy en el primer fallo transitorio)
                if (count >= MaxFailuresBeforeUnhealthy)
                    _registry.MarkUnhealthy(bridge.EmpresaId, $"TCP failed on port {bridge.Port} ({count} consecutive)");
            }
        }

        // The first failed probe already triggers this scan, before the unhealthy threshold is
        // reached. The scan is not limited to the service of the failing bridge.
        if (anyUnhealthy)
            RestartStoppedBridgeServices();
    }

    private static async Task<bool> ProbeTcpAsync(int port, CancellationToken ct)
    {
        try
        {
            using var client = new System.Net.Sockets.TcpClient();
            var connectTask = client.ConnectAsync(System.Net.IPAddress.Loopback, port);
            // A cancelled token completes this delay as cancelled. WhenAny still returns it
            // without throwing, so the probe reports false.
            var timeoutTask = Task.Delay(TimeSpan.FromSeconds(2), ct);
            var completedTask = await Task.WhenAny(connectTask, timeoutTask);
            if (completedTask != connectTask) return false;
            // Rethrows a refused or failed connection, and the catch turns that into false.
            await connectTask; // propaga si hubo error en conexión
            return client.Connected;
        }
        catch { return false; }
    }

    private void RestartStoppedBridgeServices()
    {
        ServiceController[] services;
        try { services = ServiceController.GetServices(); }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[BridgeMonitor] No se pudo listar servicios Windows — verificar permisos");
            return;
        }

        foreach (var svc in services)
        {
            try
            {
                if (!svc.ServiceName.Equals(BridgeServicePrefix, StringComparison.OrdinalIgnoreCase) &&
                    !svc.ServiceName.StartsWith(BridgeProcessPrefix, StringComparison.OrdinalIgnoreCase))
                    continue;

                if (svc.Status == ServiceControllerStatus.Stopped)
                {
                    _logger.LogWarning("[BridgeMonitor] Servicio {Svc} detenido — intentando reinicio", svc.ServiceName);
                    svc.Start();
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "[BridgeMonitor] No se pudo reiniciar {Svc} — puede requerir permisos de administrador", svc.ServiceName);
            }
            finally
            {
                // Each matching, skipped or failed controller from GetServices is disposed here.
                try { svc.Dispose(); } catch { }
            }
        }
    }
}
