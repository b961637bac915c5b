/*
 * Tests MovilVendedorController with principals whose authentication type is MovilToken.
 * Controlador builds a MovilVendedorServicio with null dependencies apart from configuration, and
 * hands the same configuration, or a new empty one, to both the service and the controller. The
 * cases cover an order whose token has no device identity, an external customer being forbidden, a
 * push token of the wrong size, and the version endpoint when the configured distribution folder
 * holds no APK.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

public class MovilVendedorTests
{
    private static MovilVendedorController Controlador(IConfiguration? cfg, params Claim[] claims) =>
        new(new MovilVendedorServicio(null!, cfg ?? new ConfigurationBuilder().Build(), null!, null!), cfg ?? new ConfigurationBuilder().Build(), NullLogger<MovilVendedorController>.Instance)
        {
            ControllerContext = new ControllerContext
            {
                HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "MovilToken")) }
            }
        };

    /// <summary>
    /// An Admin role, a name and a numeric NameIdentifier, but no device claim, which is why
    /// CrearPedido answers with ok false in the first test.
    /// </summary>
    private static readonly Claim[] Vendedor = { new(ClaimTypes.Role, "Admin"), new(ClaimTypes.Name, "ana"), new(ClaimTypes.NameIdentifier, "5") };

    /// <summary>
    /// Fails unless the result is an OkObjectResult, so the errors checked through it come back
    /// with status 200 and an ok flag.
    /// </summary>
    private static JsonElement Cuerpo(IActionResult r) => JsonSerializer.SerializeToElement(Assert.IsType<OkObjectResult>(r).Value);

    [Fact]
    public async Task UnPedidoDelVendedorPideElDispositivoDelTokenYNoEsParaExternos()
    {
        var req = new MovilPedidoReq { ClienteId = 3, ClaveIdempotencia = "clave-0001", Partidas = new() { new MovilPartidaReq { ProductoId = 9, Cantidad = 2 } } };

        var cuerpo = Cuerpo(await Controlador(null, Vendedor).CrearPedido(req));

        // The order is answered with ok false and a message naming the device, not with an error
        // status.
        Assert.False(cuerpo.GetProperty("ok").GetBoolean());
        Assert.Contains("dispositivo", cuerpo.GetProperty("mensaje").GetString());
        // A Cliente role with EsInternoPerfil set to Exterior is forbidden outright.
        Assert.IsType<ForbidResult>(await Controlador(null, new Claim(ClaimTypes.Role, "Cliente"), new Claim("EsInternoPerfil", "Exterior")).CrearPedido(req));
    }

    [Fact]
    public async Task UnTokenPushFueraDeMedidaSeRechazaSinGuardarse()
    {
        // The service is null here, so the short token must be refused before anything is stored.
        var c = new MovilVendedorController(null!, new ConfigurationBuilder().Build(), NullLogger<MovilVendedorController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(Vendedor, "MovilToken")) } }
        };

        Assert.False(Cuerpo(await c.PushToken(new MovilPushReq { Token = "corto" })).GetProperty("ok").GetBoolean());
    }

    [Fact]
    public void SinApkPublicadoLaVersionNoEstaDisponible()
    {
        var dir = Directory.CreateTempSubdirectory().FullName;
        // The new temporary directory is empty, so the version lookup finds no package in
        // Plataforma:DistMovil.
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["Plataforma:DistMovil"] = dir }).Build();

        var cuerpo = Cuerpo(Controlador(cfg, Vendedor).Version());

        // ok stays true, and only disponible reports that nothing is published.
        Assert.True(cuerpo.GetProperty("ok").GetBoolean());
        Assert.False(cuerpo.GetProperty("disponible").GetBoolean());
    }
}
