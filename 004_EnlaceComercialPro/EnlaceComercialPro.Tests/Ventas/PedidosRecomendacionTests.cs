using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

public class PedidosRecomendacionTests
{
    private static PedidosController Controlador(params Claim[] claims) =>
        new(null!, new ConfigurationBuilder().Build(), null!, null!, null!, null!, NullLogger<PedidosController>.Instance)
        {
            ControllerContext = new ControllerContext
            {
                HttpContext = new DefaultHttpContext
                {
                    User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")),
                    RequestServices = new ServiceCollection().AddLogging().BuildServiceProvider()
                }
            }
        };

    [Fact]
    public async Task UnClienteNoVeSugerenciasNiBandejaDeOtroCliente()
    {
        var c = Controlador(new Claim("RolUsuario", "Cliente"), new Claim("ClienteId", "5"));
        Assert.IsType<ForbidResult>(await c.GetSugerenciaPrecio(7));
        Assert.IsType<ForbidResult>(await c.GetOrdenesPedido(7));
        Assert.IsType<ForbidResult>(await c.RecalcularBlindajeOrdenes(7));
        Assert.IsType<ForbidResult>(await c.GetRecomendacionesPedido(7));
    }

    [Fact]
    public async Task SinBaseLaBandejaRespondeErrorConOkFalso()
    {
        var r = Assert.IsType<ObjectResult>(await Controlador(new Claim("RolUsuario", "Interno")).RecalcularBlindajeOrdenes(3));
        Assert.Equal(500, r.StatusCode);
        Assert.False(JsonSerializer.SerializeToElement(r.Value).GetProperty("ok").GetBoolean());
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador(new Claim("RolUsuario", "Interno")).GetSugerenciaPrecio(3)).StatusCode);
    }
}
