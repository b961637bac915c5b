/*
 * Runs a hosted loop that first waits 30 seconds and then, every few minutes, opens a fresh scope,
 * validates the license and copies the outcome into the shared app state flags. A pass that throws
 * is logged, and the loop just waits for the next one. Stopping the host cancels the pending
 * delay, which ends the loop.
 */
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Comprueba la licencia periódicamente y actualiza AppStateService
/// para bloquear el portal sin intervención del operador.
/// </summary>
internal sealed class LicenseBackgroundService : BackgroundService
{
    private readonly ILogger<LicenseBackgroundService> _logger;
    private readonly IServiceProvider _services;
    /// <summary>
    /// Minutes between passes, used both in the startup log and in the delay at the end of each
    /// pass.
    /// </summary>
    private readonly int _intervalMinutes = 5;

    public LicenseBackgroundService(
        ILogger<LicenseBackgroundService> logger,
        IServiceProvider serviceProvider)
    {
        _logger   = logger;
        _services = serviceProvider;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation(
            "LicenseBackgroundService iniciado. Intervalo: {Min} min.",
            _intervalMinutes);

        // Esperar 30 s al arranque para que el portal termine de cargar
        await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken);

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                _logger.LogDebug("Revisando licencia desde BackgroundService...");

                // A new scope per pass lets scoped services be resolved from this long-lived
                // service, and they are disposed when the pass ends.
                using var scope = _services.CreateScope();
                var licSvc  = scope.ServiceProvider.GetRequiredService<ILicenseService>();
                var appState = scope.ServiceProvider.GetRequiredService<AppStateService>();

                var lic = await licSvc.ValidateLicenseAsync();
                // A null result leaves both flags as they were, so the previous state carries
                // over.
                if (lic is not null)
                {
                    // Unlike the update flag, this flag is rewritten on every pass, so the portal
                    // unblocks once the license validates again.
                    if (lic.BloqueaPortal)
                    {
                        appState.IsLicenseInvalid = true;
                        _logger.LogWarning("Licencia INVÁLIDA: {Msg}", lic.Message);
                    }
                    else
                    {
                        appState.IsLicenseInvalid = false;
                        _logger.LogDebug("Licencia OK (BackgroundService).");
                    }

                    // The update flag is only ever set to true here, so once a pass demands an
                    // update this loop never clears it.
                    if (lic.ForceUpdate && lic.MinRequiredVersion is { Length: > 0 })
                    {
                        _logger.LogWarning("Update requerido por licencia.");
                        appState.ForceUpdateRequired = true;
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en LicenseBackgroundService.");
            }

            await Task.Delay(TimeSpan.FromMinutes(_intervalMinutes), stoppingToken);
        }
    }
}
