/*
 * Tracks announced hosts by machine id. HandleRegistroAsync adds an entry, sends an ack, then runs
 * the socket's receive loop until it closes; on exit it removes the entry only if it is still the
 * one this call created. SendStartAsync writes to the same socket, and both writers share the
 * entry's SendGate so sends never overlap. Listar reads LastSeenUtc, which the receive loop
 * refreshes, to list and prune hosts.
 */
using System.Collections.Concurrent;
using System.Net.WebSockets;
using System.Text.Json;

namespace EnlaceComercialPro.Services.EscritorioRemoto;

/// <summary>
/// Registro en memoria de los equipos con Escritorio Remoto Soporte anunciados, para listarlos en la pantalla Iniciar.
/// Per-proceso y efímero (se re-anuncian por el WS de señalización), con tope de equipos registrados. NO persistente.
/// </summary>
public static class HostRegistry
{
    /// <summary>Equipos anunciados, por huella del equipo.</summary>
    public static readonly ConcurrentDictionary<string, HostEntry> Hosts = new();
    private const int TopeHosts = 100;
    private const int TamanoFrame = 600;

    /// <summary>
    /// Registra el equipo anunciado, le envía un ack y mantiene abierto el canal por el que recibe los JOBs. Al cerrarse el canal, el equipo sale del registro.
    /// </summary>
    public static async Task HandleRegistroAsync(WebSocket ws, string machineId, string? name)
    {
        // Tope: en vez de sobrescribir la llave a ciegas, rechazar el registro de una llave NUEVA si el registro está lleno (una llave existente se refresca siempre: re-anuncio/reconexión). Anti-DoS por inundar Hosts.
        var existente = Hosts.ContainsKey(machineId);
        // A known machine id always passes, so a host can reconnect; only a new id is refused once
        // 100 entries exist.
        if (!existente && Hosts.Count >= TopeHosts)
        {
            try { ws.Abort(); } catch { }   // cerrar sobre-capacidad (anti-DoS por crecimiento ilimitado del registro)
            return;
        }
        var entry = new HostEntry { MachineId = machineId, Name = name, Ws = ws, LastSeenUtc = DateTime.UtcNow };
        if (Hosts.TryGetValue(machineId, out var prev) && !ReferenceEquals(prev, entry))
            try { prev.Ws?.Abort(); } catch { }   // cerrar el canal del anuncio anterior
        // Replacing the entry makes the older connection's loop end without removing this one,
        // because its finally block compares references.
        Hosts[machineId] = entry;
        try
        {
            // Ack plataforma→host {type,v,pub}: versión y clave pública con la que el host verifica la firma de los JOBs.
            try
            {
                var ackBytes = JsonSerializer.SerializeToUtf8Bytes(new { type = "ack", v = 1, pub = ErStartSigner.PublicaB64() });
                // The gate is taken even for the ack, because SendStartAsync may already have
                // found this entry and be writing to the same socket.
                await entry.SendGate.WaitAsync();
                try { await ws.SendAsync(ackBytes, WebSocketMessageType.Text, true, CancellationToken.None); } finally { entry.SendGate.Release(); }
            }
            catch { /* best-effort: ignorar */ }

            var buf = new byte[TamanoFrame];   // mensajes pequeños; su contenido se ignora, solo refresca la presencia
            // Ack failures are swallowed, so the loop still runs; any receive exception ends it
            // and the entry is removed.
            while (ws.State == WebSocketState.Open)
            {
                var r = await ws.ReceiveAsync(new ArraySegment<byte>(buf), CancellationToken.None);
                if (r.MessageType == WebSocketMessageType.Close) break;
                // A message larger than the 600-byte buffer arrives over several receives, and
                // each one refreshes LastSeenUtc.
                entry.LastSeenUtc = DateTime.UtcNow;
            }
        }
        catch { }
        finally { if (Hosts.TryGetValue(machineId, out var cur) && ReferenceEquals(cur, entry)) Hosts.TryRemove(machineId, out _); }
    }

    /// <summary>Envía el JOB firmado "inicia sesión" al hostee por su canal WS. Best-effort: `false` si el hostee ya cayó o el envío falla.</summary>
    public static async Task<bool> SendStartAsync(string machineId, string agentToken, string signalUrl, object[]? iceServers)
    {
        // Returns false without signing when the id is unknown or its socket is not open.
        if (!Hosts.TryGetValue(machineId, out var he) || he.Ws == null || he.Ws.State != WebSocketState.Open) return false;
        var (issuedAt, nonce, mac) = ErStartSigner.FirmarStart(machineId, agentToken, signalUrl);
        // ts, nonce and sig come from FirmarJob's result; iceServers is passed through as given.
        var json = JsonSerializer.SerializeToUtf8Bytes(new { type = "start", token = agentToken, signal = signalUrl, iceServers, ts = issuedAt, nonce, sig = mac });
        try
        {
            await he.SendGate.WaitAsync();
            try { await he.Ws.SendAsync(json, WebSocketMessageType.Text, true, CancellationToken.None); }
            finally { he.SendGate.Release(); }
            return true;
        }
        catch { return false; }
    }

    /// <summary>Lista de hosts anunciados vistos recientemente, para la pantalla Iniciar del técnico. Poda los entries zombi de hosts caídos.</summary>
    public static object[] Listar()
    {
        const int staleHeartbeatSecs = 300;   // sin anuncio → caducar (liberar el entry zombi de un host caído)
        var now = DateTime.UtcNow;
        var arr = new List<object>();
        foreach (var e in Hosts.Values)
        {
            var idle = (int)(now - e.LastSeenUtc).TotalSeconds;
            // An entry idle over 300 seconds is removed only when its socket is no longer open. At
            // 301 seconds with an open socket it stays registered but is left out of the list,
            // while at 300 seconds it is still listed.
            if (idle > staleHeartbeatSecs && e.Ws?.State != WebSocketState.Open) { Hosts.TryRemove(e.MachineId!, out _); continue; }   // liberar el entry zombi
            if (idle <= staleHeartbeatSecs) arr.Add(new { machineId = e.MachineId, name = e.Name, segsDesdeVisto = idle });
        }
        return arr.ToArray();
    }
}
