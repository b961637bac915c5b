/*
 * Runs for the app's lifetime and deletes old read notifications every six hours, starting one
 * minute after launch. Each pass opens its own DI scope so that scoped services are created fresh,
 * and it skips the purge when the master connection reports no connection. Errors are logged and
 * the loop waits for the next cycle, while cancellation ends it quietly.
 */
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.DependencyInjection;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Servicio en segundo plano que limpia periódicamente notificaciones leídas
/// ya antiguas. El ciclo arranca con un retraso y reintenta en caso de error, para no
/// tirar la app al arrancar.</summary>
public sealed class NotificacionesLimpiezaService : BackgroundService
{
    private static readonly TimeSpan Retraso = TimeSpan.FromMinutes(1);
    private static readonly TimeSpan Ciclo = TimeSpan.FromHours(6);

    private readonly IServiceScopeFactory _scopes;
    private readonly ILogger<NotificacionesLimpiezaService> _logger;

    public NotificacionesLimpiezaService(IServiceScopeFactory scopes, ILogger<NotificacionesLimpiezaService> logger)
    {
        _scopes = scopes;
        _logger = logger;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // Retraso inicial para no competir con el arranque de la aplicación.
        try { await Task.Delay(Retraso, stoppingToken); } catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                // The scope is disposed at the end of each pass, which releases the services
                // resolved from it.
                using var scope = _scopes.CreateScope();
                var conexion = scope.ServiceProvider.GetRequiredService<IConexionMaestra>();
                if (conexion.HayConexion)
                {
                    var servicio = scope.ServiceProvider.GetRequiredService<INotificacionesService>();
                    var borradas = await servicio.PurgarLeidasAntiguasAsync(30);
                    // A pass that deletes nothing writes no log entry.
                    if (borradas > 0)
                        _logger.LogInformation("Limpieza de notificaciones: {n} leídas antiguas eliminadas.", borradas);
                }
            }
            catch (OperationCanceledException) { return; }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error en la limpieza periódica de notificaciones; se reintentará.");
            }

            // A shutdown during the wait breaks the loop instead of throwing, so the host stops
            // without an error.
            try { await Task.Delay(Ciclo, stoppingToken); } catch (OperationCanceledException) { break; }
        }
    }
}
