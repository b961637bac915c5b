/*
 * Tests how PedidosController edits order lines, changes status, works out what is left to invoice
 * and reads quote items from an image. Controlador can register an IAIService in the request
 * services, so an action that looks it up through the request gets the fake VisionFija, which
 * returns a fixed text for vision calls and counts them. The fake's other methods throw, so a test
 * that reached them would fail. The static CalcularPendientesPorFacturar is called directly with
 * in-memory inputs.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

public class PedidosPartidasYPermisosTests
{
    /// <summary>
    /// Llamadas counts vision calls, so a test can show that a refused upload never reached the
    /// service.
    /// </summary>
    private sealed class VisionFija(string respuesta) : IAIService
    {
        public int Llamadas;
        public Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null) => throw new NotSupportedException();
        public Task<T> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null) => throw new NotSupportedException();
        public Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null) { Llamadas++; return Task.FromResult(respuesta); }
    }

    private static PedidosController Controlador(IAIService? ia, params Claim[] claims)
    {
        var sc = new ServiceCollection().AddLogging();
        // With a null argument no IAIService is registered.
        if (ia != null) sc.AddSingleton(ia);
        return new(null!, new ConfigurationBuilder().Build(), null!, null!, null!, null!, NullLogger<PedidosController>.Instance)
        {
            ControllerContext = new ControllerContext
            {
                HttpContext = new DefaultHttpContext
                {
                    User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")),
                    RequestServices = sc.BuildServiceProvider()
                }
            }
        };
    }

    private static readonly Claim Personal = new("RolUsuario", "Interno");
    private static readonly Claim Cliente = new("RolUsuario", "Cliente");

    [Fact]
    public async Task EditarLasPartidasPideDatosYNoEsParaClientes()
    {
        // A DetalleJSON of only whitespace is a 400 for staff, and customers may not edit lines at
        // all.
        Assert.IsType<BadRequestObjectResult>(await Controlador(null, Personal).ActualizarDetallePedido(4, new ActualizarDetallePedidoRequest { IdPedido = 4, DetalleJSON = " " }));
        Assert.IsType<ForbidResult>(await Controlador(null, Cliente).ActualizarDetallePedido(4, new ActualizarDetallePedidoRequest { IdPedido = 4, DetalleJSON = "[]" }));
    }

    [Fact]
    public async Task UnClienteNoCambiaElEstatusNiReactivaNiFactura()
    {
        var c = Controlador(null, Cliente);
        // The extra arguments are null, so the customer's refusal has to come before they are
        // used. Staff asking to reactivate order 0 get a 400.
        Assert.IsType<ForbidResult>(await c.ActualizarEstatusPedido(new ActualizarEstatusPedidoRequest { IdPedido = 4, Estatus = "Cancelado" }, null!, null!));
        Assert.IsType<ForbidResult>(await c.Reactivar(4));
        Assert.IsType<ForbidResult>(await c.Facturar(4, null!));
        Assert.IsType<BadRequestObjectResult>(await Controlador(null, Personal).Reactivar(0));
    }

    [Fact]
    public async Task SinLecturaDelPedidoAbacoYPedidoDeInternetRespondenError()
    {
        var c = Controlador(null, Personal);
        // Without data dependencies both lookups answer 500 instead of throwing.
        Assert.Equal(500, Assert.IsType<ObjectResult>(await c.ConsultarEnAbaco(4)).StatusCode);
        Assert.Equal(500, Assert.IsType<ObjectResult>(await c.BuscarOInternetOrder(4)).StatusCode);
    }

    [Fact]
    public async Task LasPartidasDeUnaImagenSeLeenSinElCercoMarkdown()
    {
        // The reply is wrapped in a markdown json fence. Of its three items, the one whose nombre
        // is a single space is dropped, and MESA, which has no quantity, gets 1.
        var ia = new VisionFija("```json\n[{\"nombre\":\"SILLA\",\"cantidad\":4,\"codigo\":\"S-1\"},{\"nombre\":\"MESA\"},{\"nombre\":\" \"}]\n```");
        // These short bytes are declared as image/png below and are accepted by the controller's
        // image check.
        var png = new byte[] { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A, 0, 0, 0, 0 };
        // Headers has to be set before ContentType, because FormFile stores the content type in
        // the header dictionary.
        IFormFile Imagen(byte[] b, string mime) => new FormFile(new MemoryStream(b), 0, b.Length, "imagen", "f") { Headers = new HeaderDictionary(), ContentType = mime };

        var r = await Controlador(ia, Personal).ParseImagenPresupuesto(Imagen(png, "image/png"), 3);

        var partidas = JsonSerializer.SerializeToElement(Assert.IsType<OkObjectResult>(r).Value).GetProperty("partidas").EnumerateArray().ToList();
        Assert.Equal(2, partidas.Count);
        Assert.Equal(1m, partidas[1].GetProperty("cantidad").GetDecimal());
        // The same bytes declared as application/pdf are refused, and Llamadas is still 1, so the
        // refusal comes before the vision call.
        Assert.IsType<BadRequestObjectResult>(await Controlador(ia, Personal).ParseImagenPresupuesto(Imagen(png, "application/pdf"), null));
        Assert.Equal(1, ia.Llamadas);
    }

    [Fact]
    public async Task LasPartidasDeUnaImagenTraenSuPrecio()
    {
        var png = new byte[] { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A, 0, 0, 0, 0 };
        var imagen = new FormFile(new MemoryStream(png), 0, png.Length, "imagen", "f") { Headers = new HeaderDictionary(), ContentType = "image/png" };

        // A bare array with no fence is read too, and precio 150.5 comes back as a decimal.
        var r = await Controlador(new VisionFija("[{\"nombre\":\"SILLA\",\"cantidad\":2,\"precio\":150.5}]"), Personal).ParseImagenPresupuesto(imagen, null);

        var partida = JsonSerializer.SerializeToElement(Assert.IsType<OkObjectResult>(r).Value).GetProperty("partidas")[0];
        Assert.Equal(150.5m, partida.GetProperty("precio").GetDecimal());
    }

    [Fact]
    public void LoYaFacturadoSeDescuentaDeLasPartidasDelMismoProductoEnOrden()
    {
        // Quantities already invoiced are taken from the lines of the same product in order.
        // Product 1 has 12 invoiced, so its first line of 10 drops to 0 and its second line of 5
        // keeps 3; product 2 has nothing invoiced and keeps 3. Parcial is true.
        var (cantidades, parcial) = PedidosController.CalcularPendientesPorFacturar(
            new List<(long, decimal)> { (1, 10m), (1, 5m), (2, 3m) }, new Dictionary<long, decimal> { [1] = 12m });
        Assert.Equal(new[] { 0m, 3m, 3m }, cantidades);
        Assert.True(parcial);
        // An invoiced quantity for a product that is not among the lines leaves Parcial false.
        Assert.False(PedidosController.CalcularPendientesPorFacturar(new List<(long, decimal)> { (2, 3m) }, new Dictionary<long, decimal> { [1] = 4m }).Parcial);
    }

    [Fact]
    public async Task UnPedidoNuevoSeRechazaVacioDeOtroClienteODemasiadoGrande()
    {
        // An empty detail is a 400, customer 5 ordering for entity 3 is forbidden, and a detail of
        // just over 200,000 characters (200,001 spaces before []) is refused as too large.
        Assert.IsType<BadRequestObjectResult>(await Controlador(null, Personal).PostNuevoPedido(new SolicitudPedidoCliente { BusinessEntityID = 3, DetalleJSON = "" }));
        Assert.IsType<ForbidResult>(await Controlador(null, Cliente, new Claim("ClienteId", "5")).PostNuevoPedido(new SolicitudPedidoCliente { BusinessEntityID = 3, DetalleJSON = "[]" }));
        Assert.IsType<BadRequestObjectResult>(await Controlador(null, Personal).PostNuevoPedido(new SolicitudPedidoCliente { BusinessEntityID = 3, DetalleJSON = new string(' ', 200001) + "[]" }));
    }
}
