/*
 * Holds one technician socket and one host socket for signalling, with a lock object and a
 * single-slot semaphore per side for writes.
 */
using System.Net.WebSockets;

namespace EnlaceComercialPro.Services.EscritorioRemoto;

/// <summary>Una sala de señalización: los WebSocket del técnico (viewer) y del hostee (agente), 1:1.</summary>
public sealed class Room
{
    public readonly object Gate = new();
    public WebSocket? Agent, Viewer;
    public readonly SemaphoreSlim AgentSend = new(1, 1), ViewerSend = new(1, 1);   // serializa escrituras por WS (WebSocket no admite envíos concurrentes)
}
