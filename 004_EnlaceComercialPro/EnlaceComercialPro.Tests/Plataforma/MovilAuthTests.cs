/*
 * Checks the mobile sign-in's refusals and the module map that a profile opens. Login builds
 * MovilAuthController around the container's MovilLoginServicio for a single request and returns
 * the Ok payload as JSON. Refusals come back as 200 with ok set to false, not as error status
 * codes.
 */
using System.Net;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services.Movil;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The app's sign-in: its refusals before any database, and the modules a profile opens.</summary>
public class MovilAuthTests
{
    private static async Task<JsonElement> Login(MovilLoginReq req)
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var c = new MovilAuthController(scope.ServiceProvider.GetRequiredService<MovilLoginServicio>(), NullLogger<MovilAuthController>.Instance);
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        http.Connection.RemoteIpAddress = IPAddress.Loopback;
        c.ControllerContext = new ControllerContext { HttpContext = http };
        // Every outcome here, refusals included, must be an OkObjectResult. Any other result type
        // fails the helper.
        var r = Assert.IsType<OkObjectResult>(await c.Login(req));
        return JsonSerializer.SerializeToElement(r.Value);
    }

    [Fact]
    public async Task Rechaza_sin_token_la_entrada_mal_formada_y_sin_base_de_usuarios()
    {
        // A three-character password is refused as malformed, and requiere2fa is false.
        var corta = await Login(new MovilLoginReq { Usuario = "ana", Password = "123" });
        Assert.False(corta.GetProperty("ok").GetBoolean());
        Assert.False(corta.GetProperty("requiere2fa").GetBoolean());

        // Well-formed, but the program has no connection string here: refused, not a 500.
        var sinBase = await Login(new MovilLoginReq { Usuario = "5512345678", Password = "secreta1" });
        Assert.False(sinBase.GetProperty("ok").GetBoolean());
        // A refusal has no token property at all, not just an empty one.
        Assert.False(sinBase.TryGetProperty("token", out _));
    }

    [Fact]
    public void Los_permisos_abren_solo_su_modulo_exacto()
    {
        // Permisos is a comma list with stray spaces and empty entries. Here gasolinas.recepcion
        // opens recepcion but not gasolinas, asistencias opens its own module, and the Vendedor
        // role does not open admin.
        var m = JsonSerializer.SerializeToElement(MovilLoginServicio.Modulos(new MovilUsuarioInfo { Rol = "Vendedor", Permisos = " asistencias, gasolinas.recepcion ,," }));
        Assert.True(m.GetProperty("asistencias").GetBoolean());
        Assert.True(m.GetProperty("recepcion").GetBoolean());
        Assert.False(m.GetProperty("gasolinas").GetBoolean());
        Assert.False(m.GetProperty("admin").GetBoolean());
    }
}
