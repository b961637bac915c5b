/*
 * Tests how GuardarPedidoCliente validates the order detail JSON and checks for a frozen
 * warehouse, with no database. The inventory dependency is a DispatchProxy that answers only
 * IsAlmacenCongeladoAsync, returning its Congelado flag, and throws NotSupportedException for any
 * other inventory call. Rechazo sends a detail string, requires a 400 and returns its message. The
 * cases cover a bad quantity or price, an empty or unparsable detail, and a frozen warehouse.
 */
using System.Reflection;
using System.Text.Json;
using EnlaceComercialPro.Controllers;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using PedidosController = EnlaceComercialPro.Modulos.Ventas.Controllers.PedidosController;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using SynoBex.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Tests.Ventas;

public class PedidoClientePortalTests
{
    /// <summary>
    /// DispatchProxy.Create builds its proxy type from this class, which needs it non-sealed,
    /// non-abstract and with a parameterless constructor.
    /// </summary>
    public class Almacen : DispatchProxy
    {
        public bool Congelado;
        protected override object? Invoke(MethodInfo? metodo, object?[]? args)
            => metodo!.Name == nameof(IInventoryService.IsAlmacenCongeladoAsync) ? Task.FromResult(Congelado) : throw new NotSupportedException();
    }

    private static PedidosController Controlador(bool congelado = false)
    {
        var inventario = DispatchProxy.Create<IInventoryService, Almacen>();
        ((Almacen)(object)inventario).Congelado = congelado;
        return new(null!, new ConfigurationBuilder().Build(), inventario, null!, null!, null!, NullLogger<PedidosController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
        };
    }

    private static async Task<string> Rechazo(PedidosController c, string detalle)
    {
        // Customer 9 is used in every case, and only the message from the 400 body is returned.
        var r = Assert.IsType<BadRequestObjectResult>(await c.GuardarPedidoCliente(new SolicitudPedidoCliente { BusinessEntityID = 9, DetalleJSON = detalle }));
        return JsonSerializer.SerializeToElement(r.Value).GetProperty("message").GetString()!;
    }

    [Fact]
    public async Task UnaPartidaSinCantidadOSinPrecioSeRechazaAntesDeGuardar()
    {
        // Items are counted from 1 and the message names each by its code, so the second item, B,
        // with quantity 0 is reported as #2 (B). The first detail wraps the items with PascalCase
        // keys and the second is a bare array with camelCase keys, and both must be read.
        Assert.Contains("#2 (B) tiene cantidad inválida", await Rechazo(Controlador(), "{\"items\":[{\"Codigo\":\"A\",\"Cantidad\":1,\"PrecioUnitario\":5},{\"Codigo\":\"B\",\"Cantidad\":0,\"PrecioUnitario\":5}]}"));
        Assert.Contains("precio unitario inválido", await Rechazo(Controlador(), "[{\"codigo\":\"A\",\"cantidad\":2,\"precioUnitario\":0}]"));
    }

    [Fact]
    public async Task UnDetalleVacioOQueNoEsJsonSeRechaza()
    {
        // An empty items wrapper and an empty lineas wrapper give different messages, and text
        // that cannot be parsed is reported as not JSON.
        Assert.Contains("no contiene partidas", await Rechazo(Controlador(), "{\"items\":[]}"));
        Assert.Contains("sin partidas", await Rechazo(Controlador(), "{\"lineas\":[]}"));
        Assert.Contains("no es JSON", await Rechazo(Controlador(), "{partidas"));
    }

    [Fact]
    public async Task ConElAlmacenCongeladoNoSeRegistraElPedido()
        => Assert.Contains("CONGELADO", await Rechazo(Controlador(congelado: true), "[{\"Codigo\":\"A\",\"Cantidad\":1,\"PrecioUnitario\":5}]"));
}
