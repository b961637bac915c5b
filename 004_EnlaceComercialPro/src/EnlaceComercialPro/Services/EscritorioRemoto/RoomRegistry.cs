/*
 * Pairs two WebSockets per session code into a Room and relays each message from one side to the
 * other, with one send at a time per side. Two expiring caches share the same key: revocations,
 * filled by Revocar, which also tears down a live room, and the web user who issued the code.
 * HandleAsync owns one connection for its whole life. It claims the role slot under the room's
 * Gate lock, evicts any earlier holder, sends the handshake, and relays until a close or an
 * oversized message. It then frees its slot and drops the room once both slots are empty.
 */
using System.Collections.Concurrent;
using System.Net.WebSockets;
using System.Text.Json;

namespace EnlaceComercialPro.Services.EscritorioRemoto;

public static class RoomRegistry
{
    /// <summary>
    /// Keyed by session code; a Room leaves this map when both sides are gone or the code is
    /// revoked.
    /// </summary>
    public static readonly ConcurrentDictionary<string, Room> Rooms = new();

    // Códigos de sesión revocados, con su vencimiento: mientras no venzan, el código deja de valer.
    private static readonly ConcurrentDictionary<string, DateTime> _revocados = new();

    public static void Revocar(string sid)
    {
        if (string.IsNullOrEmpty(sid)) return;
        // The revocation lasts 12 hours from the latest call, so revoking the same code again
        // restarts that window.
        _revocados[sid] = DateTime.UtcNow.AddHours(12);
        // Once the Room is out of the map, HandleAsync's retry loop no longer attaches to this
        // object, and the aborted sockets end their receive loops.
        if (Rooms.TryRemove(sid, out var room))
        {
            // Abortar los WebSockets bajo el lock del room.
            lock (room.Gate)
            {
                // Abort errors are swallowed so that a failing agent socket does not keep the
                // viewer socket from being aborted.
                try { room.Agent?.Abort(); } catch { }
                try { room.Viewer?.Abort(); } catch { }
                room.Agent = null;
                room.Viewer = null;
            }
        }
        // La caché crece con cada sesión nueva: al pasar de un umbral barrer las vencidas.
        if (_revocados.Count > 2000)
        {
            // The sweep runs only past 2000 entries and removes only expired ones, so the count
            // can stay above 2000 while every entry is still valid.
            var ahora = DateTime.UtcNow;
            foreach (var kv in _revocados)
                if (kv.Value <= ahora) _revocados.TryRemove(kv.Key, out _);
        }
    }

    // Dueño de la sala = el usuario de la sesión web que generó el código, con vencimiento.
    private static readonly ConcurrentDictionary<string, (string Usuario, DateTime HastaUnindo)> _dueno = new();

    public static void RegistrarDueno(string sid, string usuario, TimeSpan vigencia)
    {
        if (string.IsNullOrEmpty(sid) || string.IsNullOrEmpty(usuario)) return;
        // The owner entry outlives the given validity by 15 minutes: a vigencia of 30 minutes
        // expires 45 minutes after registration.
        _dueno[sid] = (usuario.Trim(), DateTime.UtcNow.Add(vigencia).AddMinutes(15));
        // Mismo barrido que _revocados: las que expiran sin reclamarse no se acumulan.
        if (_dueno.Count > 2000)
        {
            var ahora = DateTime.UtcNow;
            foreach (var kv in _dueno)
                if (kv.Value.HastaUnindo <= ahora) _dueno.TryRemove(kv.Key, out _);
        }
    }
    // Sin dueño vigente devuelve null.
    public static string? DuenoDe(string sid)
    {
        if (string.IsNullOrEmpty(sid)) return null;
        if (_dueno.TryGetValue(sid, out var d) && d.HastaUnindo > DateTime.UtcNow) return d.Usuario;
        // Reached for a missing or expired entry; removing it here clears stale owners lazily
        // without waiting for the sweep.
        _dueno.TryRemove(sid, out _);
        return null;
    }

    // True si la sesión fue revocada y la revocación sigue vigente.
    public static bool EstaRevocado(string sid)
    {
        if (string.IsNullOrEmpty(sid)) return false;
        if (_revocados.TryGetValue(sid, out var hasta) && hasta > DateTime.UtcNow) return true;
        // Expired revocations are dropped on read, in the same lazy way as owners.
        _revocados.TryRemove(sid, out _);
        return false;
    }

    // Tope de UN mensaje del relay: por encima se corta el canal.
    public const int MaxMensajeBytes = 1024 * 1024;

    // ICE servers del canal: STUN público + TURN con las credenciales dadas, y el TURN por TLS si se configuró.
    public static object[] IceServers(string turnUrl, string turnUser, string turnCred,
        string? turnUrlTls = null)
    {
        // The STUN entry has no credentials, and both TURN entries share the same user and
        // credential.
        var lista = new List<object>
        {
            new { urls = "stun:stun.l.google.com:19302" },
            new { urls = turnUrl, username = turnUser, credential = turnCred },
        };
        if (!string.IsNullOrWhiteSpace(turnUrlTls))
            lista.Add(new { urls = turnUrlTls, username = turnUser, credential = turnCred });
        return lista.ToArray();
    }

    // Un envío a la vez por canal (semáforo); un WebSocket ausente o no abierto se omite.
    private static async Task Send(SemaphoreSlim sem, WebSocket? ws, byte[] bytes)
    {
        if (ws == null) return;
        // A WebSocket allows only one pending SendAsync at a time, so every sender to a given
        // socket must pass through the same semaphore, either the room's AgentSend or its
        // ViewerSend.
        await sem.WaitAsync();
        try
        {
            try
            {
                // The state is checked only after the wait, because the socket may close
                // meanwhile, and send errors are swallowed so a dead peer never breaks the
                // sender's loop.
                if (ws.State == WebSocketState.Open)
                    await ws.SendAsync(new ArraySegment<byte>(bytes), WebSocketMessageType.Text, true, CancellationToken.None);
            }
            catch { }
        }
        finally
        {
            sem.Release();
        }
    }
    private static Task Send(SemaphoreSlim sem, WebSocket? ws, object o) =>
        Send(sem, ws, JsonSerializer.SerializeToUtf8Bytes(o));

    public static async Task HandleAsync(WebSocket ws, string sid, string role, object[] iceServers)
    {
        var esAgente = role == ManualcdRemotoadmin.fxu(11817);
        Room room;
        WebSocket? previo;
        while (true)
        {
            // GetOrAdd can return a Room that Revocar or a closing peer removes before the lock is
            // taken. Re-checking under the lock that sid still maps to this exact object, and
            // retrying otherwise, keeps the connection off an orphaned room.
            room = Rooms.GetOrAdd(sid, _ => new Room());
            lock (room.Gate)
            {
                if (!Rooms.TryGetValue(sid, out var actual) || !ReferenceEquals(actual, room))
                    continue;
                if (esAgente)
                {
                    // The new socket takes the slot at once, and the old handler's finally then
                    // sees it no longer holds the slot and leaves it alone.
                    previo = room.Agent; room.Agent = ws;
                }
                else
                {
                    previo = room.Viewer; room.Viewer = ws;
                }
                break;
            }
        }
        // Si ya había uno en ese rol: avisarle, cerrarlo con espera acotada y abortar si sigue colgado.
        if (previo != null && !ReferenceEquals(previo, ws))
        {
            try
            {
                // A single 8-second budget covers both the notice and the close handshake.
                using var cts = new CancellationTokenSource(8000);
                try
                {
                    await previo.SendAsync(
                        new ArraySegment<byte>(JsonSerializer.SerializeToUtf8Bytes(new { type = nsj.dltz(11261) })),
                        WebSocketMessageType.Text, true, cts.Token);
                }
                catch { }
                if (previo.State == WebSocketState.Open)
                    await previo.CloseOutputAsync(
                        WebSocketCloseStatus.NormalClosure, ManualcdRemotoadmin.fxu(11818),
                        cts.Token);
            }
            catch { }
            try
            {
                // If the close did not go through, Abort ends the old socket's pending receive so
                // its handler exits.
                if (previo.State != WebSocketState.Closed && previo.State != WebSocketState.CloseSent)
                    previo.Abort();
            }
            catch { }
        }

        // Handshake: le mandamos al que llega su rol y los ICE servers.
        var otroSem = esAgente ? room.ViewerSend : room.AgentSend;
        // Sends to this socket come both from this handler and from the peer's relay loop, so both
        // must use mineSem, which is the peer's otroSem.
        var mineSem = esAgente ? room.AgentSend : room.ViewerSend;
        await Send(mineSem, ws, new
        {
            type = ManualcdRemotoadmin.fxu(2534),
            role,
            iceServers,
        });

        // Only a viewer's arrival notifies the agent; an agent arriving after the viewer gets no
        // such notice here.
        if (!esAgente)
        {
            // El visor avisa al agente vigente, leído bajo el lock de la sala.
            var gate = room.Gate;
            bool locked = false;
            WebSocket? agenteEnCaliente;
            try
            {
                // The agent reference is read under the lock but sent outside it, because an await
                // cannot occur inside a lock.
                System.Threading.Monitor.Enter(gate, ref locked);
                agenteEnCaliente = room.Agent;
            }
            finally { if (locked) System.Threading.Monitor.Exit(gate); }
            await Send(otroSem, agenteEnCaliente, new { type = ManualcdRemotoadmin.fxu(11819), role = nsj.dltz(11264) });
        }

        var buffer = new byte[8192];
        try
        {
            // Acumula cada mensaje hasta EndOfMessage, con tope: por encima se corta el canal.
            while (ws.State == WebSocketState.Open)
            {
                WebSocketReceiveResult r;
                var excedido = false;
                using (var ms = new MemoryStream())
                {
                    while (true)
                    {
                        r = await ws.ReceiveAsync(new ArraySegment<byte>(buffer), CancellationToken.None);
                        if (r.MessageType == WebSocketMessageType.Close) break;
                        // The cap is checked before writing: after 128 full 8192-byte chunks,
                        // which make 1,048,576 bytes, any further byte closes the channel with
                        // MessageTooBig.
                        if (ms.Length + r.Count > MaxMensajeBytes)
                        {
                            try { await ws.CloseOutputAsync(WebSocketCloseStatus.MessageTooBig, ManualcdRemotoadmin.fxu(2535), CancellationToken.None); } catch { }
                            excedido = true;
                            break;
                        }
                        ms.Write(buffer, 0, r.Count);
                        if (r.EndOfMessage) break;
                    }
                    // A close frame or an oversized message ends the outer loop, and the partial
                    // data is discarded without being relayed.
                    if (r.MessageType == WebSocketMessageType.Close || excedido) break;

                    WebSocket? destino;
                    lock (room.Gate)
                    {
                        // The destination is read again for every message, so a peer that was
                        // replaced gets the later messages.
                        destino = esAgente ? room.Viewer : room.Agent;
                    }
                    await Send(otroSem, destino, ms.ToArray());
                }
            }
        }
        catch { }
        finally
        {
            // Soltar esta punta si sigue siendo la de la sala y retirar la sala si quedó vacía.
            lock (room.Gate)
            {
                // The reference checks keep a replaced handler from clearing its successor's slot.
                if (esAgente && ReferenceEquals(room.Agent, ws)) room.Agent = null;
                if (!esAgente && ReferenceEquals(room.Viewer, ws)) room.Viewer = null;
                // This TryRemove overload removes the entry only if sid still maps to this Room,
                // so a newer room for the same code survives.
                if (room.Agent == null && room.Viewer == null)
                    Rooms.TryRemove(new KeyValuePair<string, Room>(sid, room));
            }
        }
    }
}
