/*
 * Keeps the scores of open leads current in two ways that run side by side inside one hosted
 * service. A nightly loop recalculates all companies shortly after start-up and then every day at
 * a fixed hour. A consumer works through on-demand requests taken from a bounded, deduplicating
 * queue. The queue marks a company as pending when it is enqueued, and the consumer clears that
 * mark only after the batch ends, so repeat requests in between are refused. Each batch resolves
 * its services from its own DI scope.
 */
using EnlaceComercialPro.Services.Crm;
using System.Threading.Channels;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>
/// Cola acotada de demanda para el recálculo del scoring (por empresa, o null=todas).
/// <c>Encolar</c> es no bloqueante: si ya hay trabajo pendiente para esa empresa no duplica,
/// y si la cola está llena descarta el aviso (el recálculo nocturno cubre el resto).
/// </summary>
public sealed class LeadScoringRecalculoCola
{
    /// <summary>
    /// Holds up to 1024 requests, and SingleReader matches the single consumer loop in the hosted
    /// service.
    /// </summary>
    private readonly Channel<string?> canal = Channel.CreateBounded<string?>(new BoundedChannelOptions(1024)
    {
        FullMode = BoundedChannelFullMode.Wait,
        SingleReader = true
    });
    /// <summary>
    /// Companies with a request queued or running, compared ignoring case; the byte value is
    /// unused. This set, not the channel, is what refuses duplicates.
    /// </summary>
    private readonly System.Collections.Concurrent.ConcurrentDictionary<string, byte> pendientes
        = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Null, meaning all companies, gets its own key, so an "all" request is deduplicated just like
    /// a single company.
    /// </summary>
    private static string Clave(string? empresaId) => empresaId ?? "";

    /// <summary>Encola un recálculo de la empresa indicada (null = todas). Devuelve false si ya estaba encolada o la cola está llena.</summary>
    public bool Encolar(string? empresaId)
    {
        // The mark is taken before writing, so when two callers race for the same company only the
        // one whose TryAdd succeeds reaches the channel.
        if (!pendientes.TryAdd(Clave(empresaId), 0)) return false;
        if (!canal.Writer.TryWrite(empresaId))
        {
            // If the write is refused the mark is undone, so a later request for that company can
            // still be accepted.
            pendientes.TryRemove(Clave(empresaId), out _);
            return false;
        }
        return true;
    }

    /// <summary>True si hay un recálculo de esa empresa pendiente o ejecutándose.</summary>
    public bool EnCurso(string? empresaId) => pendientes.ContainsKey(Clave(empresaId));

    internal ChannelReader<string?> Lector => canal.Reader;
    /// <summary>
    /// Called by the consumer after every batch, whether it succeeded or failed, which reopens that
    /// company for new requests.
    /// </summary>
    internal void Liberar(string? empresaId) => pendientes.TryRemove(Clave(empresaId), out _);
}

/// <summary>
/// Recalcula la temperatura de los leads abiertos:
/// <list type="bullet">
///   <item>Nocturno: tras una breve pausa de arranque, y después a diario a una hora fija.</item>
///   <item>Bajo demanda: vía <see cref="LeadScoringRecalculoCola"/>; los avisos repetidos se deduplican en la cola.</item>
/// </list>
/// </summary>
public class LeadScoringNightlyService : BackgroundService
{
    private readonly ILogger<LeadScoringNightlyService> _logger;
    private readonly IServiceScopeFactory _scopes;
    private readonly LeadScoringRecalculoCola _cola;
    private static readonly TimeSpan Pausa = TimeSpan.FromSeconds(2);
    private const int HoraNocturna = 2;

    public LeadScoringNightlyService(
        ILogger<LeadScoringNightlyService> logger, IServiceScopeFactory scopes, LeadScoringRecalculoCola cola)
    {
        _logger = logger;
        _scopes = scopes;
        _cola = cola;
    }

    /// <summary>
    /// Both loops share the stopping token, and the service completes only when both have returned.
    /// </summary>
    protected override Task ExecuteAsync(CancellationToken stoppingToken) =>
        Task.WhenAll(EjecutarNocturnoAsync(stoppingToken), ConsumirColaAsync(stoppingToken));

    // --- Consumidor de la cola bajo demanda. Procesa cada encolado y libera
    // el "pendiente" al terminar (para poder encolar de nuevo si entra un aviso mientras tanto). ---
    private async Task ConsumirColaAsync(CancellationToken ct)
    {
        try
        {
            // ReadAllAsync waits for items until cancellation, so requests are handled one at a
            // time in arrival order.
            await foreach (var empresaId in _cola.Lector.ReadAllAsync(ct))
            {
                // The finally below releases the mark even on failure or cancellation; without it
                // the company would stay pending and every later Encolar for it would return
                // false.
                try
                {
                    // Cancellation is rethrown by RecalcularLoteAsync and ends the loop through
                    // the break below. Other errors are already logged there and count as 0 leads.
                    var afectados = await RecalcularLoteAsync(empresaId, ct);
                    _logger.LogInformation("LeadScoring bajo demanda (empresa={Empresa}): {N} leads recalculados.", empresaId ?? "todas", afectados);
                }
                catch (OperationCanceledException) { break; }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "LeadScoring bajo demanda fallido.");
                }
                finally { _cola.Liberar(empresaId); }
            }
        }
        catch (OperationCanceledException) { /* cierre */ }
    }

    // --- Recálculo nocturno: pausa de arranque y luego diario a la hora fijada. ---
    private async Task EjecutarNocturnoAsync(CancellationToken ct)
    {
        // The short pause makes the first pass run soon after start-up instead of waiting for the
        // fixed hour.
        try { await Task.Delay(Pausa, ct); } catch (OperationCanceledException) { return; }

        while (!ct.IsCancellationRequested)
        {
            try
            {
                var arranque = DateTime.Now;
                var afectados = 0;
                using (var scope = _scopes.CreateScope())
                {
                    var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
                    // When there is no CRM connection the pass is skipped, and the log still
                    // reports 0 leads.
                    if (db.HayConexionCrm && !ct.IsCancellationRequested)
                        afectados += await RecalcularLoteAsync(null, ct);   // todas las empresas
                }
                _logger.LogInformation("LeadScoring nocturno: {N} leads recalculados en {Segundos}s.", afectados, (DateTime.Now - arranque).TotalSeconds);
            }
            catch (OperationCanceledException) { break; }
            catch (Exception ex)
            {
                _logger.LogError(ex, "LeadScoring nocturno fallido.");
            }

            // Errors above do not end the loop; only cancellation does, either here or in the
            // catch blocks.
            try { await Task.Delay(HastaProximaEjecucion(), ct); } catch (OperationCanceledException) { break; }
        }
    }

    /// <summary>Un lote de recálculo; los errores se registran y cuentan como 0 leads.</summary>
    private async Task<int> RecalcularLoteAsync(string? empresaId, CancellationToken ct)
    {
        try
        {
            // A fresh scope per batch gives each run its own scoped services, which are disposed
            // when the batch ends.
            using var scope = _scopes.CreateScope();
            var svc = scope.ServiceProvider.GetRequiredService<ILeadScoringService>();
            return await svc.RecalcularAbiertosAsync(empresaId, ct);
        }
        catch (OperationCanceledException) { throw; }
        catch (Exception ex)
        {
            // Only non-cancellation errors reach this point. Cancellation is rethrown above so
            // that both loops can stop.
            _logger.LogWarning(ex, "LeadScoring: recálculo fallido (empresa={Empresa}).", empresaId ?? "todas");
            return 0;
        }
    }

    /// <summary>
    /// Returns the time from now until the next 02:00 local time. At 01:30 it returns 30 minutes.
    /// At 02:00 or later, today's slot counts as past, so at 03:15 it returns 22 h 45 min.
    /// </summary>
    private static TimeSpan HastaProximaEjecucion()
    {
        var ahora = DateTime.Now;
        var prox = ahora.Date.AddHours(HoraNocturna);
        if (prox <= ahora) prox = prox.AddDays(1);
        return prox - ahora;
    }
}
