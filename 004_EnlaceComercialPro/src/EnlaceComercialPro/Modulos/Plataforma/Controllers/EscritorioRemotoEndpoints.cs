/*
 * Maps two WebSocket endpoints that do all their access checks before accepting the socket,
 * because the HTTP status code can no longer be sent once the socket is accepted. /relay/session
 * validates a signed query token, takes room and role from its payload, applies extra checks to
 * operators, caps new rooms, then hands the socket to RoomRegistry with that room's ICE servers.
 * /relay/exportada checks the capture request, resolves the target from "to", and passes the
 * socket to RemoteCaptureHost. Both endpoints allow anonymous callers and skip rate limiting, so
 * access rests on the handler checks.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services.EscritorioRemoto;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

public static class EscritorioRemotoEndpoints
{
    public static void MapEscritorioRemotoEndpoints(this WebApplication app)
    {
        app.MapGet("/relay/session", async (HttpContext ctx, ISignedTokenService tok, ITurnIceProvider turnIce) =>
        {
            // Plain HTTP requests get 400 before any token work.
            if (!ctx.WebSockets.IsWebSocketRequest) { ctx.Response.StatusCode = 400; return; }
            // Antes de aceptar el WS: el token debe llegar en la query. 'room' y 'role'
            // van ligados al token (anti-escalada).
            var raw = ctx.Request.Query["token"].ToString();
            // A missing token query becomes an empty string, and the payload is used only after
            // Validar succeeds.
            if (!tok.Validar(raw, out var payload)) { ctx.Response.StatusCode = 401; return; }
            var sala = ReglasEscritorioRemoto.LeerSalaYRol(payload);
            if (sala is null) { ctx.Response.StatusCode = 401; return; }
            var (room, role) = sala.Value;
            // A blank room is rejected so clients never meet in an unnamed room.
            if (string.IsNullOrWhiteSpace(room)) { ctx.Response.StatusCode = 401; return; }

            if (role == ReglasEscritorioRemoto.Operator)
            {
                if (!ReglasEscritorioRemoto.OrigenPermitido(ctx.Request.Headers["Origin"].ToString(), ctx.Request.Host.Value)) { ctx.Response.StatusCode = 403; return; }
                if (ctx.User is not { Identity.IsAuthenticated: true }) { ctx.Response.StatusCode = 401; return; }
                var exportadorDeEsteRoom = ReglasEscritorioRemoto.ExportadorDeSala(room);
                // A room with an exporter needs a matching user name, and the admin or usr_id
                // check applies only when ExportadorDeSala returns null.
                if (exportadorDeEsteRoom != null)
                {
                    // Sólo el propio usuario puede operar su sesión exportada.
                    if (!string.Equals(exportadorDeEsteRoom, ctx.User.Identity!.Name ?? "", StringComparison.OrdinalIgnoreCase))
                    {
                        ctx.Response.StatusCode = 403; return;
                    }
                }
                else if (!ReglasEscritorioRemoto.PuedeOperar(ReglasEscritorioRemoto.TieneAlgunRol(ctx.User.IsInRole, ReglasEscritorioRemoto.RolesAdmin), ctx.User.FindFirst("usr_id")?.Value))
                {
                    ctx.Response.StatusCode = 403; return;
                }
            }
            // Cota global de salas: sólo acota la apertura de salas nuevas, no las
            // reconexiones a una sala ya existente.
            if (!RoomRegistry.Rooms.ContainsKey(room) && RoomRegistry.Rooms.Count >= 100)
            { ctx.Response.StatusCode = 503; return; }   // servidor con demasiadas salas
            // The using statement disposes the socket once RunAsync finishes.
            using var ws = await ctx.WebSockets.AcceptWebSocketAsync();
            // Los TURN/ICE son por sala.
            await RoomRegistry.HandleAsync(ws, room, role, turnIce.IceServersFor(room));
        }).AllowAnonymous().DisableRateLimiting();

        app.MapGet("/relay/exportada", async (HttpContext ctx) =>
        {
            if (!ctx.WebSockets.IsWebSocketRequest) { ctx.Response.StatusCode = 400; return; }
            if (!ReglasEscritorioRemoto.PeticionDeCapturaPermitida(ctx)) { ctx.Response.StatusCode = 403; return; }
            var to = ReglasEscritorioRemoto.ExportadorDeSala(ctx.Request.Query["to"].ToString());
            if (to == null) { ctx.Response.StatusCode = 400; return; }
            // The requested role is resolved together with the target.
            var role = ReglasEscritorioRemoto.RolDeCaptura(ctx.Request.Query["role"].ToString(), to);
            using var ws = await ctx.WebSockets.AcceptWebSocketAsync();
            await RemoteCaptureHost.RunAsync(ws, to, role);
        }).AllowAnonymous().DisableRateLimiting();
    }
}
