/*
 * Covers permission and input checks on PedidosController actions, built with null data
 * dependencies, an empty configuration and a request service provider that has only logging.
 * Controlador takes claims: RolUsuario Interno marks staff, and RolUsuario Cliente with a
 * ClienteId claim marks a customer. The tests check that customers are refused prices, SKU
 * mappings, deliveries, learned phrases, suggestions and order trays where the test expects it;
 * that bad input gets 400 before any data access; that vision status follows configuration; and
 * that database failures come back as 500 with ok false.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

public class PedidosModuloTests
{
    /// <summary>
    /// Registering logging in RequestServices gives a provider for any lookup through the request,
    /// while the data dependencies stay null.
    /// </summary>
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

    private static readonly Claim Personal = new("RolUsuario", "Interno");
    /// <summary>
    /// Builds the ClienteId claim from a number.
    /// </summary>
    private static Claim Cliente(long id) => new("ClienteId", id.ToString());

    [Fact]
    public async Task UnClienteNoLeePreciosDeOtroCliente()
    {
        var r = await Controlador(new Claim("RolUsuario", "Cliente"), Cliente(5)).GetPrecioEspecifico(1, 7);
        // The refusal is status 403 inside an ObjectResult, not a ForbidResult.
        Assert.Equal(403, Assert.IsType<ObjectResult>(r).StatusCode);
    }

    [Fact]
    public async Task HomologarUnSkuPideCodigoODescripcionYUnProducto()
    {
        var c = Controlador(Personal);
        // With no customer code the request is a 400, and a 51-character code is also a 400. A
        // customer whose own ClienteId is 3 is still forbidden, so mapping is refused to customers
        // even for their own records.
        Assert.IsType<BadRequestObjectResult>(await c.BuscarSkuPorComprador(new HomologacionRequest { ClienteId = 3, LocalProductID = 9 }));
        Assert.IsType<BadRequestObjectResult>(await c.BuscarSkuPorComprador(new HomologacionRequest { ClienteId = 3, CodigoCliente = new string('X', 51), LocalProductID = 9 }));
        Assert.IsType<ForbidResult>(await Controlador(new Claim("RolUsuario", "Cliente"), Cliente(3))
            .BuscarSkuPorComprador(new HomologacionRequest { ClienteId = 3, CodigoCliente = "A1", LocalProductID = 9 }));
    }

    [Fact]
    public async Task UnaEntregaSinPedidoOPedidaPorUnClienteSeRechaza()
    {
        // IdPedido 0 is bad input for staff, while a customer is forbidden even with a positive
        // id.
        Assert.IsType<BadRequestObjectResult>(await Controlador(Personal).GenerarEntrega(new GenerarEntregaRequest { IdPedido = 0 }));
        Assert.IsType<ForbidResult>(await Controlador(new Claim("RolUsuario", "Cliente"), Cliente(3)).GenerarEntrega(new GenerarEntregaRequest { IdPedido = 4 }));
    }

    [Fact]
    public async Task AprenderUnaFrasePideProductoYFraseYSoloDelPropioCliente()
    {
        // ProductID 0 is refused for staff, and a customer with ClienteId 3 writing for customer 4
        // is forbidden.
        Assert.IsType<BadRequestObjectResult>(await Controlador(Personal).LearnProduct(new EnlaceComercialPro.Models.DiccionarioAprendizaje { ClienteId = 3, ProductID = 0, FraseWhatsApp = "dos cajas" }));
        Assert.IsType<ForbidResult>(await Controlador(new Claim("RolUsuario", "Cliente"), Cliente(3))
            .LearnProduct(new EnlaceComercialPro.Models.DiccionarioAprendizaje { ClienteId = 4, ProductID = 8, FraseWhatsApp = "dos cajas" }));
    }

    [Fact]
    public async Task CapturarEnElErpRevisaCadaRenglonAntesDeTocarLaBase()
    {
        // Each call sends one product for customer 3 and returns the message of the 400. There is
        // no database, so every line is checked before data access.
        async Task<string> Rechazo(ProductoPedidoRobot p)
        {
            var r = Assert.IsType<BadRequestObjectResult>(await Controlador(Personal).CapturarSdk(new SolicitudPedidoRobot { ClienteId = 3, Productos = [p] }));
            return JsonSerializer.SerializeToElement(r.Value).GetProperty("message").GetString()!;
        }
        Assert.Contains("no tiene código", await Rechazo(new ProductoPedidoRobot { Descripcion = "CAMARON", Cantidad = 1 }));
        Assert.Contains("mayor a cero", await Rechazo(new ProductoPedidoRobot { Codigo = "A1", Cantidad = 0 }));
        // A Descuento of 120 is outside the 0 to 100 range.
        Assert.Contains("entre 0 y 100", await Rechazo(new ProductoPedidoRobot { Codigo = "A1", Cantidad = 2, Descuento = 120 }));
        // A request with no Productos at all is also a 400.
        Assert.IsType<BadRequestObjectResult>(await Controlador(Personal).CapturarSdk(new SolicitudPedidoRobot { ClienteId = 3 }));
    }

    [Fact]
    public void ElEstadoDeVisionDiceSiHayLlaveYSiElProveedorLeeImagenes()
    {
        // With a key, provider and model set, both disponible and soportaVision are true; an empty
        // configuration gives disponible false.
        var config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
        {
            ["Vision:ApiKey"] = "sk-0123456789abcdef", ["Vision:Provider"] = "OpenAI", ["Vision:Model"] = "gpt-4o-mini"
        }).Build();
        var cuerpo = JsonSerializer.SerializeToElement(Assert.IsType<OkObjectResult>(Controlador(Personal).VisionStatus(config)).Value);
        Assert.True(cuerpo.GetProperty("disponible").GetBoolean());
        Assert.True(cuerpo.GetProperty("soportaVision").GetBoolean());
        Assert.False(JsonSerializer.SerializeToElement(Assert.IsType<OkObjectResult>(Controlador(Personal).VisionStatus(new ConfigurationBuilder().Build())).Value).GetProperty("disponible").GetBoolean());
    }

    [Fact]
    public async Task UnClienteNoVeSugerenciasNiBandejaDeOtroCliente()
    {
        var c = Controlador(new Claim("RolUsuario", "Cliente"), new Claim("ClienteId", "5"));
        // Customer 5 asking for customer 7's data is forbidden on all four endpoints.
        Assert.IsType<ForbidResult>(await c.GetSugerenciaPrecio(7));
        Assert.IsType<ForbidResult>(await c.GetOrdenesPedido(7));
        Assert.IsType<ForbidResult>(await c.RecalcularBlindajeOrdenes(7));
        Assert.IsType<ForbidResult>(await c.GetRecomendacionesPedido(7));
    }

    [Fact]
    public async Task SinBaseLaBandejaRespondeErrorConOkFalso()
    {
        // With no database the action answers 500 with ok false in its body instead of throwing,
        // and GetSugerenciaPrecio also answers 500.
        var r = Assert.IsType<ObjectResult>(await Controlador(new Claim("RolUsuario", "Interno")).RecalcularBlindajeOrdenes(3));
        Assert.Equal(500, r.StatusCode);
        Assert.False(JsonSerializer.SerializeToElement(r.Value).GetProperty("ok").GetBoolean());
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador(new Claim("RolUsuario", "Interno")).GetSugerenciaPrecio(3)).StatusCode);
    }
}
