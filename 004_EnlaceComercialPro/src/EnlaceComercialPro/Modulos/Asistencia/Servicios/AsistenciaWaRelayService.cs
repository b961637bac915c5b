/*
 * Relays staff WhatsApp messages for branch offices through the server's number from a background
 * loop. Each cycle first syncs the relay's directory with the staff phones collected from every
 * branch database, then drains the relay mailbox. Each message is answered through
 * AsistenciaWhatsAppService.TryRelayAsync. The sync state (_resincronizar, _directorioId,
 * _ultimaSincronizacion) is shared between the loop and SincronizarPronto, so an outside caller
 * can force a full re-link on the next cycle.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Relé WhatsApp corriendo en ESTE servidor.
/// Las sucursales sin sesión propia suben sus mensajes al buzón; este worker los procesa y
/// envía por el MISMO número del servidor. Ciclos con espera variable: más cortos cuando
/// el buzón trae mensajes.
/// </summary>
public sealed class AsistenciaWaRelayService : BackgroundService
{
    private readonly IServiceProvider _servicios;
    private readonly IWhatsAppRelay _relay;
    private readonly ILogger<AsistenciaWaRelayService> _log;
    /// <summary>Re-vincular el directorio LID al reactivarse el relé o cambiar el personal.</summary>
    private volatile bool _resincronizar = true;
    /// <summary>
    /// Sorted, comma-joined list of the last directory sent successfully; it is compared with the
    /// freshly read list to decide whether the relay needs the directory again.
    /// </summary>
    private string _directorioId = "";
    /// <summary>
    /// Set on every sync attempt, even a failed one. With the flag clear, the next attempt waits 24
    /// hours from this time.
    /// </summary>
    private DateTime _ultimaSincronizacion = DateTime.MinValue;
    /// <summary>
    /// Throttles the missing-URL warning in ProcesarAsync to one every 10 minutes.
    /// </summary>
    private DateTime _ultimoAvisoUrl = DateTime.MinValue;

    public AsistenciaWaRelayService(IServiceProvider sp, IWhatsAppRelay relay, ILogger<AsistenciaWaRelayService> log)
    {
        _servicios = sp;
        _relay = relay;
        _log = log;
    }

    /// <summary>Fuerza re-vincular (tras cambiar el personal de una sucursal).</summary>
    public void SincronizarPronto()
    {
        _resincronizar = true;
        // Clearing the stored id as well as setting the flag makes the next read always differ
        // from what was last sent.
        _directorioId = "";
    }

    protected override async Task ExecuteAsync(CancellationToken stop)
    {
        // Waits 8 seconds before the first cycle; a cancellation during this wait ends the worker
        // without running any cycle.
        try { await Task.Delay(TimeSpan.FromSeconds(8), stop); } catch { return; }
        while (!stop.IsCancellationRequested)
        {
            // Default pause when the relay is not in use, reports no Celulares, or the cycle
            // threw. Polling drops to 2 seconds after a batch with messages and 5 seconds after an
            // empty one.
            int espera = 365;
            try
            {
                if (_relay.EnUso)
                {
                    // Re-sincronizar el directorio LID al activarse el relé, y periódicamente después.
                    if (_resincronizar || (DateTime.UtcNow - _ultimaSincronizacion).TotalHours >= 24)
                        await SincronizarDirectorioAsync();
                    if (_relay.Estado.Celulares > 0)
                    {
                        var buzon = await _relay.BuzonAsync(stop);
                        foreach (var m in buzon)
                            await ProcesarAsync(m);
                        // Messages are processed one at a time in mailbox order before the shorter
                        // pause is chosen.
                        espera = buzon.Count > 0 ? 2 : 5;
                    }
                }
            }
            catch (OperationCanceledException) { break; }
            catch (Exception ex) { _log.LogError(ex, "[WA][RELAY] Ciclo falló"); }

            try { await Task.Delay(TimeSpan.FromSeconds(espera), stop); } catch { break; }
        }
    }

    private async Task SincronizarDirectorioAsync()
    {
        // A base that fails to read is skipped, so the list may be partial; the id below then
        // differs and triggers a new send.
        bool forzar = _resincronizar;
        _resincronizar = false;
        var nums = await ObtenerPersonalAsync();
        // ID estable: ordenar evita releer el directorio si solo cambió el orden de la misma lista.
        string id = string.Join(",", nums.OrderBy(x => x));
        _ultimaSincronizacion = DateTime.UtcNow;
        // The forced flag sends even when the list is unchanged. On failure both the flag and the
        // stored id stay as they were, so a forced sync retries on the next cycle.
        if (forzar || id != _directorioId)
        {
            var (exito, cuantos, msg) = await _relay.DirectorioAsync(nums);
            if (exito)
            {
                _directorioId = id;
                _log.LogInformation("[WA][RELAY] Directorio sincronizado ({N} números)", cuantos);
            }
            else
            {
                if (forzar) _resincronizar = true;
                _log.LogWarning("[WA][RELAY] Directorio: {Msg}", msg);
            }
        }
    }

    /// <summary>
    /// El personal de TODAS las bases (múltiples sucursales por relé único). Se quedan los
    /// teléfonos con largo completo, recortados a sus últimos dígitos, que en su base
    /// aparecen una sola vez.
    /// </summary>
    private async Task<List<string>> ObtenerPersonalAsync()
    {
        // Duplicates are judged only within each base. A number that appears once in base A and
        // once in base B is still kept, and only once.
        var personal = new HashSet<string>();
        var pb = _servicios.GetRequiredService<PersonalBases>();
        foreach (var (_, cs) in pb.ConPersonal())
        {
            try
            {
                using var db = new SqlConnection(cs);
                await db.OpenAsync();
                // Bases that lack employee phones, or whose relay setting does not match the
                // expected value, contribute nothing.
                if (!await db.TieneTelefonosEmpleadosAsync()) continue;
                if (await db.LeerAjusteAsync("CLAVE_AJUSTE_RELAY") != "VALOR_AJUSTE_RELAY") continue;
                var filas = await db.QueryAsync<string>(
                    "SELECT REPLACE(REPLACE(ISNULL(Telefono,''),',',','),' ','') FROM Empleados" +
                    " WHERE Activo=1 AND Telefono IS NOT NULL AND Telefono<>''");
                // Conteo por teléfono: 1 = único;
                // 2+ = COMPARTIDO, nunca se intenta vincular porque jamás se sabría a quién.
                foreach (var g in filas
                    .Select(t => string.Concat((t ?? "").Where(char.IsDigit)))
                    .Where(t => t.Length >= 10)
                    .Select(t => t[(t.Length - 10)..])
                    .ToList()
                    .GroupBy(x => x))
                {
                    // Example: after keeping only digits, a 13-digit phone becomes its last 10
                    // digits. Shorter phones are dropped. If two active employees in one base
                    // reduce to the same key, the group count is 2 and neither is added.
                    if (g.Count() == 1) personal.Add(g.Key);
                }
            }
            catch (Exception ex) { _log.LogWarning(ex, "[WA][RELAY] Error leyendo el personal de una base"); }
        }
        return personal.ToList();
    }

    /// <summary>
    /// Procesa un mensaje recibido por el canal del servidor con el motor conversacional
    /// (AsistenciaWhatsAppService.TryRelayAsync).
    /// </summary>
    private async Task ProcesarAsync(RelayMensaje m)
    {
        if (string.IsNullOrWhiteSpace(m.De)) return;
        // A null URL means no relay is attempted. The sender still gets an unavailable notice, so
        // the message is not left unanswered.
        string? puerto = _relay.UrlPublica();
        // Avisar como mucho cada cierto tiempo: repetirlo por cada mensaje solo inunda el log.
        if (puerto == null)
        {
            if ((DateTime.UtcNow - _ultimoAvisoUrl).TotalMinutes >= 10)
            {
                _ultimoAvisoUrl = DateTime.UtcNow;
                _log.LogWarning("[WA][RELAY] URL pública sin configurar: no se relayarán mensajes desde el cliente web");
            }
            await _relay.EnviarAsync(m.De, "⚠️ El servidor no está disponible.");
            return;
        }
        // A fresh scope per message means the conversation service, and whatever it resolves, is
        // disposed when this method returns.
        using var scope = _servicios.CreateScope();
        var sr = scope.ServiceProvider.GetRequiredService<AsistenciaWhatsAppService>();
        string texto = m.Texto ?? "";
        var (ok, rp, rt, rd) = await sr.TryRelayAsync(m.De, texto, puerto);
        // A non-null rd selects the four-argument send, with empty strings in place of null rp or
        // rt. Otherwise a non-null rp is sent as plain text. When there is no reply,
        // DetectarMotivo chooses the fallback: the greeting if it finds no reason in the text,
        // otherwise the no-open-incident notice.
        if (ok && rd != null)
            await _relay.EnviarAsync(m.De, rp ?? "", rt ?? "", rd);
        else if (ok && rp != null)
            await _relay.EnviarAsync(m.De, rp);
        else if (AsistenciaWhatsAppService.DetectarMotivo(texto) == null)
            await _relay.EnviarAsync(m.De, "👋 Para avisar por qué no irás, manda un audio o tu configuración incluye tu número.");
        else
            await _relay.EnviarAsync(m.De, "🤔 No encontré ninguna incidencia abierta para ti.");
    }
}
