/*
 * Hosted background loop that waits 90 seconds after start, then calls RelojServidor.RevisarAsync
 * every eight hours and logs a warning when the clock is out of tolerance or could not be checked;
 * results within tolerance are not logged.
 */
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Busca de forma periódica en Internet la hora real (NTP) y la compara
/// con la del servidor, para alertar de desvíos grandes (SRVR-0006).
///
/// Solo para DIAGNÓSTICO: NUNCA altera el reloj del sistema. Si no puede
/// consultar Internet, no informa de ningún desfase falso.
/// </summary>
public sealed class RelojServidorService : BackgroundService
{
    private readonly ILogger<RelojServidorService> _log;

    public RelojServidorService(ILogger<RelojServidorService> log)
    {
        _log = log;
    }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        // Pequeña pausa inicial para no competir con el arranque de la aplicación.
        try { await Task.Delay(TimeSpan.FromSeconds(90), ct); }
        catch { return; }

        while (!ct.IsCancellationRequested)
        {
            try
            {
                var desfase = await RelojServidor.RevisarAsync(ct);
                // Correcto is a nullable bool, so comparing it with false and with null separates
                // the three outcomes, and true falls through without logging.
                if (desfase.Correcto == false)
                {
                    // A positive drift means the local clock is ahead, matching the sign
                    // convention of DesfaseSegAsync.
                    _log.LogWarning("Reloj del servidor desfasado: {Seg} s ({Sentido}) respecto a Internet ({Ntp}).",
                        desfase.DesfaseSeg, desfase.DesfaseSeg > 0 ? "el servidor está adelantado" : "el servidor está atrasado", desfase.Fuente);
                }
                else if (desfase.Correcto is null)
                {
                    _log.LogWarning("Reloj del servidor no comprobado: {Error}", desfase.Error);
                }
            }
            catch (Exception ex)
            {
                // RevisarAsync already catches failures from each source, so only exceptions that
                // escape it reach here; they are logged at debug level and the loop keeps running.
                _log.LogDebug(ex, "No se pudo revisar el reloj del servidor.");
            }

            // Revisión cada 8 horas.
            try { await Task.Delay(TimeSpan.FromHours(8), ct); }
            catch (OperationCanceledException) { break; }
        }
    }
}
