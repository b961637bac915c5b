/*
 * Runs in the background, repeatedly claiming due outbox messages through IOutboxService and
 * sending each by email with SmtpEmailService, then recording success or a scheduled retry. A new
 * DI scope per batch gives each pass fresh repository and SMTP instances, while the time of the
 * last stuck-message recovery is the only state kept between passes. After an initial delay, the
 * loop takes the next batch at once when the previous one had successes and otherwise waits the
 * poll interval.
 */
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;

/// <summary>
/// Background worker que drena ECRMP_OutboxMensajes usando SmtpEmailService existente.
/// Cada N segundos:
///   1) Toma lote de PENDIENTES con WITH (UPDLOCK, READPAST) → estado ENVIANDO.
///   2) Intenta enviar (email actualmente).
///   3) Si OK → ENVIADO. Si falla → REINTENTO con backoff exponencial.
///   4) Tras N=8 intentos → estado FALLIDO (DLQ interno).
/// Sin gestión de proveedor — sólo usa la cuenta SMTP que el usuario ya configuró.
/// </summary>
public class OutboxDispatcherService : BackgroundService
{
    /// <summary>
    /// Retry wait chosen by attempt number after a failure: a message failing for the first time
    /// (Intentos 0 becomes 1) uses index 0 and is rescheduled one minute later; a third failure
    /// waits 15 minutes.
    /// </summary>
    private static readonly TimeSpan[] DelaysReintento =
    {
        TimeSpan.FromMinutes(1),    // intento 1
        TimeSpan.FromMinutes(5),    // intento 2
        TimeSpan.FromMinutes(15),   // intento 3
        TimeSpan.FromHours(1),      // intento 4
        TimeSpan.FromHours(6),      // intento 5
        TimeSpan.FromHours(12),     // intento 6
        TimeSpan.FromHours(24),     // intento 7
        TimeSpan.FromDays(2)        // intento 8 (último antes de FALLIDO)
    };
    /// <summary>
    /// Reaching this count marks the message FALLIDO: with Intentos 7 a failure makes 8, so it is
    /// not rescheduled.
    /// </summary>
    private const int MaxIntentos = 8;
    private const int LoteSize = 20;
    private static readonly TimeSpan PollInterval = TimeSpan.FromSeconds(15);
    /// <summary>
    /// Passed to RecuperarMensajesAtascadosAsync: a message left ENVIANDO longer than this is
    /// returned to PENDIENTE.
    /// </summary>
    private static readonly TimeSpan StuckUmbral = TimeSpan.FromMinutes(10);
    /// <summary>
    /// Delays the first batch after host start; cancellation during this wait exits without
    /// processing anything.
    /// </summary>
    private static readonly TimeSpan ArranqueDelay = TimeSpan.FromSeconds(20);

    private readonly IServiceScopeFactory _scopes;
    private readonly ILogger<OutboxDispatcherService> _logger;
    /// <summary>
    /// MinValue makes the first batch run stuck-message recovery; afterwards it runs at most once
    /// every five minutes.
    /// </summary>
    private DateTime _ultimaRecuperacion = DateTime.MinValue;

    public OutboxDispatcherService(IServiceScopeFactory scopes, ILogger<OutboxDispatcherService> logger)
    {
        _scopes = scopes;
        _logger = logger;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        _logger.LogInformation("OutboxDispatcherService iniciado.");
        try { await Task.Delay(ArranqueDelay, stoppingToken); }
        catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                var procesados = await ProcesarLoteAsync(stoppingToken);
                // procesados counts only successful sends, so a batch where every message failed
                // also waits before the next poll, while a batch with any success loops
                // immediately to drain the backlog.
                if (procesados == 0)
                    await Task.Delay(PollInterval, stoppingToken);
            }
            catch (OperationCanceledException)
            {
                // Cancellation from the delays or the repository ends the loop instead of being
                // logged as an error.
                break;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en ciclo OutboxDispatcherService");
                // Any other error, including one raised while recording a message's failure,
                // pauses 30 seconds before the next pass so a database outage does not spin the
                // loop.
                try { await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken); }
                catch (OperationCanceledException) { break; }
            }
        }
        _logger.LogInformation("OutboxDispatcherService detenido.");
    }

    private async Task<int> ProcesarLoteAsync(CancellationToken stoppingToken)
    {
        // Disposing the scope at the end of the batch releases the scoped repository and SMTP
        // service.
        using var scope = _scopes.CreateScope();
        var repo = scope.ServiceProvider.GetRequiredService<IOutboxService>();
        // GetService returns null when no SmtpEmailService is registered; each message then fails
        // into the retry schedule instead of the batch throwing.
        var smtp = scope.ServiceProvider.GetService<SmtpEmailService>();

        // Recovery periódico de mensajes atascados en ENVIANDO.
        if (DateTime.UtcNow - _ultimaRecuperacion > TimeSpan.FromMinutes(5))
        {
            // A recovery failure is only logged and the timestamp is still advanced, so recovery
            // is attempted again five minutes later rather than on every batch.
            try
            {
                var recuperados = await repo.RecuperarMensajesAtascadosAsync(StuckUmbral);
                if (recuperados > 0)
                    _logger.LogWarning("Outbox: {N} mensajes atascados ENVIANDO regresados a PENDIENTE.", recuperados);
            }
            catch (Exception ex) { _logger.LogWarning(ex, "Stuck-recovery falló"); }
            _ultimaRecuperacion = DateTime.UtcNow;
        }

        var lote = await repo.TomarLotePendienteAsync(LoteSize, stoppingToken);
        // Nothing due: returning 0 makes ExecuteAsync wait the poll interval.
        if (lote.Count == 0) return 0;

        int procesados = 0;
        foreach (var msg in lote)
        {
            // Messages left in the batch after cancellation stay ENVIANDO until a later recovery
            // pass returns them to PENDIENTE.
            if (stoppingToken.IsCancellationRequested) break;
            try
            {
                if (!string.Equals(msg.Canal, "EMAIL", StringComparison.OrdinalIgnoreCase))
                    throw new InvalidOperationException("Canal no soportado: " + msg.Canal);
                if (smtp is null)
                    throw new InvalidOperationException("SmtpEmailService no disponible.");

                // A message with a null or 0 AccountId falls back to the first active SMTP account
                // at send time.
                int accountId = msg.AccountId.GetValueOrDefault();
                if (accountId == 0)
                    accountId = (await smtp.GetAccountsAsync())
                        .FirstOrDefault(a => a.IsActive)?.AccountId ?? 0;
                // Unsupported channel, missing SMTP service and no active account are thrown like
                // a send error, so they follow the same retry schedule.
                if (accountId == 0)
                    throw new InvalidOperationException("Sin cuenta SMTP activa.");

                await smtp.SendEmailAsync(
                    accountId: accountId,
                    toEmail: msg.Destinatario,
                    subject: msg.Asunto ?? "",
                    textBody: msg.CuerpoTexto ?? "",
                    htmlBody: msg.CuerpoHtml ?? "");

                // The message counts as processed only after the ENVIADO update completes.
                await repo.MarcarEnviadoAsync(msg.IdMensaje);
                procesados++;
                _logger.LogInformation("Outbox {Id} enviado → {Dest}", msg.IdMensaje, msg.Destinatario);
            }
            catch (Exception ex)
            {
                int nuevosIntentos = msg.Intentos + 1;
                bool definitivo = nuevosIntentos >= MaxIntentos;
                // The index is attempts minus one, clamped to the table's end; a definitive
                // failure uses zero, so proxima is simply now.
                TimeSpan delay = definitivo
                    ? TimeSpan.Zero
                    : DelaysReintento[Math.Min(nuevosIntentos - 1, DelaysReintento.Length - 1)];
                var proxima = DateTime.Now.Add(delay);

                // Stores the new attempt count and error; the repository sets FALLIDO when
                // definitivo, otherwise PENDIENTE due at proxima.
                await repo.MarcarFalloAsync(msg.IdMensaje, nuevosIntentos, proxima, ex.Message, definitivo);
                _logger.LogWarning(ex, "Outbox {Id} falló (intento {Int}/{Max}). Próximo: {Prox}",
                    msg.IdMensaje, nuevosIntentos, MaxIntentos,
                    definitivo ? "DEFINITIVO" : proxima.ToString("o"));
            }
        }
        return procesados;
    }
}
