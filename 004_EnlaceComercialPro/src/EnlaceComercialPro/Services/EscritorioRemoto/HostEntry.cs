/*
 * Mutable state for one connected host. SendGate lets only one sender at a time write to Ws.
 */
namespace EnlaceComercialPro.Services.EscritorioRemoto;

/// <summary>Una conexión de host (agente o operador).</summary>
public sealed class HostEntry
{
    public System.Net.WebSockets.WebSocket? Ws;
    public string MachineId = "";
    public string Name = "";
    public DateTime LastSeenUtc;
    public readonly SemaphoreSlim SendGate = new(1, 1);
}
