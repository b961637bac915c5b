/*
 * The exported session's capture channel: the capture socket and its counterpart meet in the
 * exporter's own relay room (one per exporting user) and RoomRegistry relays between them.
 */
using System.Net.WebSockets;

namespace EnlaceComercialPro.Services.EscritorioRemoto;

public static class RemoteCaptureHost
{
    public static Task RunAsync(WebSocket ws, string exportador, string role)
        => RoomRegistry.HandleAsync(ws, "exportada:" + exportador, role, []);
}
