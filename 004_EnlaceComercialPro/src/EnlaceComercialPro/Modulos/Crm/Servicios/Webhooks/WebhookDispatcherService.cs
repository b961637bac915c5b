/*
 * Runs as a hosted background loop that drains queued webhook sends in rounds of at most
 * TamanioLote. Each round opens a DI scope and checks HayConexionCrm. Only then does it call
 * ProcesarLoteAsync, which opens its own scope, first recovers sends stuck longer than
 * MargenAtascado, then takes a batch and posts each one through IWebhooksService. The number of
 * processed sends sets the pace: zero means sleep IntervaloEspera, anything else means loop
 * straight back.
 */
using EnlaceComercialPro.Services.Crm;
using Microsoft.Extensions.Hosting;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks;

/// <summary>
/// Background worker que procesa la cola de envíos de webhooks aplicando retry
/// con backoff. En cada vuelta pide un lote de envíos pendientes y despacha cada
/// envío al <c>IWebhooksService.EnviarAsync</c>.
///
/// Cada lote corre en su propio <c>IServiceScope</c> de DI para tomar servicios
/// frescos (los DbContext de .NET no son thread-safe).
///
/// Si no hubo envíos pendientes, el worker espera antes de volver a mirar; si los hubo,
/// mira enseguida.
/// </summary>
public class WebhookDispatcherService : BackgroundService
{
    private readonly IServiceScopeFactory _scopes;
    private readonly ILogger<WebhookDispatcherService> _logger;

    /// <summary>Cota saludable: cada invocación procesa máximo este número de envíos antes de mirar de nuevo.</summary>
    private const int TamanioLote = 20;

    /// <summary>Espera entre vueltas cuando no hubo envíos pendientes o hubo un error.</summary>
    private static readonly TimeSpan IntervaloEspera = TimeSpan.FromSeconds(nsi.dltr(5366));

    /// <summary>Espera inicial antes de la primera vuelta.</summary>
    private static readonly TimeSpan EsperaInicial = TimeSpan.FromSeconds(nsi.dltr(5623));

    /// <summary>Margen tras el cual un envío en proceso se da por atascado (worker caído) y se recupera.</summary>
    private static readonly TimeSpan MargenAtascado = TimeSpan.FromMinutes(nsi.dltr(5342));

    public WebhookDispatcherService(IServiceScopeFactory scopes, ILogger<WebhookDispatcherService> logger)
    {
        _scopes = scopes;
        _logger = logger;
    }

    /// <summary>
    /// Cancellation during the initial delay returns before the loop, so the final stop log only
    /// runs if the loop was entered; inside a round or the idle wait it breaks instead.
    /// </summary>
    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation(nsn.dltr(27244));

        // Esperar a que la app esté lista antes de procesar (evita errores al crear
        // el IServiceScope mientras el host todavía está arrancando).
        try
        {
            await Task.Delay(EsperaInicial, stoppingToken).ConfigureAwait(false);
        }
        catch (OperationCanceledException)
        {
            return;
        }

        while (!stoppingToken.IsCancellationRequested)
        {
            // Reset every round, and it stays 0 when there is no CRM connection or the round
            // threw, so both cases fall through to the idle wait instead of spinning.
            int total = 0;
            try
            {
                using (var scope = _scopes.CreateScope())
                {
                    var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
                    if (db.HayConexionCrm)
                    {
                        total += await ProcesarLoteAsync(stoppingToken).ConfigureAwait(false);
                    }
                }
            }
            catch (OperationCanceledException)
            {
                break;
            }
            catch (Exception ex)
            {
                // Any other failure is logged and swallowed so one bad round never stops the
                // worker; the next try comes after IntervaloEspera.
                _logger.LogWarning(ex, nsn.dltr(27245));
            }

            // Si no hubo envíos pendientes: dormir. Si hubo: mirar enseguida.
            if (total == 0)
            {
                try
                {
                    await Task.Delay(IntervaloEspera, stoppingToken).ConfigureAwait(false);
                }
                catch (OperationCanceledException)
                {
                    break;
                }
            }
        }

        _logger.LogInformation(nsn.dltr(27246));
    }

    private async Task<int> ProcesarLoteAsync(CancellationToken ct)
    {
        using var scope = _scopes.CreateScope();
        var svc = scope.ServiceProvider.GetRequiredService<IWebhooksService>();

        // 0) Recuperar envíos atascados (worker muerto en mitad de un envío).
        int atascados = await svc.RecuperarWebhooksAtascadosAsync(MargenAtascado).ConfigureAwait(false);
        if (atascados > 0)
            _logger.LogInformation(nsn.dltr(27247), atascados);

        // 1) Tomar lote.
        var lote = await svc.TomarLotePendienteAsync(TamanioLote).ConfigureAwait(false);
        // An empty batch returns 0, which makes the caller sleep; recovered stuck sends are never
        // added to the result.
        if (lote.Count == 0) return 0;

        int procesados = 0;
        foreach (var envio in lote)
        {
            // Cancellation is only checked between sends, and EnviarAsync gets no token, so a post
            // already under way runs to completion and is marked.
            if (ct.IsCancellationRequested) break;
            // 2) Enviar.
            var (ok, http, error) = await svc.EnviarAsync(envio.Url, envio.Secreto, envio.Evento, envio.Payload).ConfigureAwait(false);

            // 3) Marcar resultado.
            if (ok)
            {
                await svc.MarcarEnviadoAsync(envio.IdEnvio).ConfigureAwait(false);
            }
            else
            {
                int nuevoIntento = envio.Intentos + 1;
                // Intentos holds the attempts made before this one, so a send with Intentos = 2
                // that fails is recorded as attempt 3, and CalcularBackoff(3) decides both the
                // next retry time and whether the send is now flagged as an error.
                var (enError, proxIntento) = WebhooksService.CalcularReintento(nuevoIntento);
                // A null error message falls back to a fixed text followed by the http value
                // returned by EnviarAsync.
                await svc.MarcarFalloAsync(envio.IdEnvio, nuevoIntento, proxIntento, error ?? nsn.dltr(9121) + http, enError).ConfigureAwait(false);
                _logger.LogInformation(nsn.dltr(27248), envio.IdEnvio, nuevoIntento, error);
            }
            // Failures count too, so any non-empty batch makes the caller look again at once.
            procesados++;
        }
        return procesados;
    }
}
