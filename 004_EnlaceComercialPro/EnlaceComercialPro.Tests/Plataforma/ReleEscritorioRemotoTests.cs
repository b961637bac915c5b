/*
 * Runs the remote-desktop websocket relay on a small test host that maps only the relay's
 * endpoints. That host shares the program's token signer and ICE provider, so tokens signed
 * through the program are checked by the same signer. Tests connect with the test server's
 * websocket client. A refused upgrade surfaces as an InvalidOperationException whose message
 * contains the HTTP status. Payloads are "k=kind;sid=session;r=role" strings. Only an rd-remote
 * token whose role the relay accepts gets a greeting and a room.
 */
using System.Net;
using System.Net.WebSockets;
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Services.EscritorioRemoto;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Routing;
using Microsoft.AspNetCore.TestHost;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>
/// The websocket relay with the program's token signer and ICE provider. The program maps it from
/// MapearApi, but in setup mode its pipeline sends /relay/* to the setup page, so the relay's own
/// rules are run on a host that maps only the relay.
/// </summary>
public class ReleEscritorioRemotoTests
{
    private static IServiceProvider Programa => PortalHost.Instancia.Fabrica.Services;

    /// <summary>
    /// Signs the payload with the program's signer, valid for five minutes, which is long enough
    /// for the whole test.
    /// </summary>
    private static string Token(string payload) =>
        Programa.GetRequiredService<ISignedTokenService>().Generar(payload, TimeSpan.FromMinutes(5));

    /// <summary>
    /// A new host for each test, so rooms and connections do not carry over from one test to the
    /// next.
    /// </summary>
    private static async Task<WebApplication> Rele()
    {
        var b = WebApplication.CreateBuilder();
        b.WebHost.UseTestServer();
        // The same singleton instances as the program, so a token signed through Programa verifies
        // on this host.
        b.Services.AddSingleton(Programa.GetRequiredService<ISignedTokenService>());
        b.Services.AddSingleton(Programa.GetRequiredService<ITurnIceProvider>());
        var app = b.Build();
        // The websocket middleware must come before the endpoints, otherwise upgrade requests
        // never reach the relay as websockets.
        app.UseWebSockets();
        app.MapEscritorioRemotoEndpoints();
        await app.StartAsync();
        return app;
    }

    [Fact]
    public async Task Sesion_con_token_del_rele_se_acepta_y_recibe_su_rol()
    {
        // Checks that the real program also maps /relay/session, even though the connection itself
        // is tested on the relay-only host.
        var rutas = Programa.GetRequiredService<EndpointDataSource>().Endpoints.OfType<RouteEndpoint>().Select(e => e.RoutePattern.RawText);
        Assert.Contains("/relay/session", rutas);

        await using var app = await Rele();
        var sid = Guid.NewGuid().ToString("N");
        var ws = await app.GetTestServer().CreateWebSocketClient()
            .ConnectAsync(new Uri($"ws://localhost/relay/session?token={Token($"k=rd-remote;sid={sid};r=tecnico")}"), default);

        var buf = new byte[8192];
        // The first message the relay sends is a JSON greeting that echoes the role taken from the
        // token.
        var r = await ws.ReceiveAsync(buf, default);
        using var saludo = JsonDocument.Parse(Encoding.UTF8.GetString(buf, 0, r.Count));
        Assert.Equal("tecnico", saludo.RootElement.GetProperty("role").GetString());
        // The static RoomRegistry now holds a room under the token's sid.
        Assert.True(RoomRegistry.Rooms.ContainsKey(sid));
        // Abort drops the socket without a close handshake; the test only needs what happened
        // during the connection.
        ws.Abort();
    }

    /// <summary>
    /// A crm-signin token is the wrong kind. An rd-remote token with role "evento" needs a web
    /// session that this request lacks. Both must get 401.
    /// </summary>
    [Theory]
    [InlineData("k=crm-signin;sid=abc;r=tecnico")]
    [InlineData("k=rd-remote;sid=abc;r=evento")]
    public async Task Sesion_con_token_de_otro_tipo_o_de_operador_sin_sesion_web_se_rechaza(string payload)
    {
        await using var app = await Rele();
        var e = await Assert.ThrowsAsync<InvalidOperationException>(() => app.GetTestServer().CreateWebSocketClient()
            .ConnectAsync(new Uri($"ws://localhost/relay/session?token={Token(payload)}"), default));
        Assert.Contains("401", e.Message);
    }

    [Fact]
    public async Task Sesion_con_token_alterado_se_rechaza_y_sin_websocket_es_400()
    {
        await using var app = await Rele();
        var e = await Assert.ThrowsAsync<InvalidOperationException>(() => app.GetTestServer().CreateWebSocketClient()
            .ConnectAsync(new Uri($"ws://localhost/relay/session?token={Token("k=rd-remote;sid=abc;r=tecnico")}x"), default));
        Assert.Contains("401", e.Message);

        // A plain GET with no websocket upgrade is refused with 400 before any token is read.
        var r = await app.GetTestClient().GetAsync("/relay/session");
        Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode);
    }

    [Fact]
    public async Task Captura_exportada_solo_desde_el_propio_equipo_sin_proxy()
    {
        await using var app = await Rele();
        var cliente = app.GetTestServer().CreateWebSocketClient();
        // The socket comes from loopback but carries a CF-Connecting-IP header, so the request
        // counts as coming through a proxy and must get 403.
        cliente.ConfigureRequest = q =>
        {
            q.HttpContext.Connection.RemoteIpAddress = IPAddress.Loopback;
            q.Headers["CF-Connecting-IP"] = "203.0.113.9";
        };
        var e = await Assert.ThrowsAsync<InvalidOperationException>(() =>
            cliente.ConnectAsync(new Uri("ws://localhost/relay/exportada?to=abc"), default));
        Assert.Contains("403", e.Message);
    }
}
