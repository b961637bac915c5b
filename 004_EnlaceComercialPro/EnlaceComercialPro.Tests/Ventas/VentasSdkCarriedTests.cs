/*
 * Runs two SDK controller actions with an accessor whose connection string is empty and a user
 * carrying ClienteId 7, and checks the fixed error text each one puts in its 500 body.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

// The order preview and the sale reprint, carried from the left-out module copies into the built
// api/pedidos-sdk and api/ventas-sdk controllers. With no connection they answer their own 500.
public class VentasSdkCarriedTests
{
    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }

    private static ControllerContext Contexto() => new()
    {
        HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity([new Claim("ClienteId", "7")], "test")) }
    };

    /// <summary>
    /// Serializing the value lets the helper read the "error" property whatever object type the
    /// controller used, an anonymous one included.
    /// </summary>
    private static string Error(IActionResult r)
    {
        var o = Assert.IsType<ObjectResult>(r);
        Assert.Equal(500, o.StatusCode);
        return JsonSerializer.SerializeToElement(o.Value).GetProperty("error").GetString()!;
    }

    [Fact]
    public async Task LaVistaPreviaDelPedidoSinBaseResponde500ConSuMensaje()
    {
        var c = new PedidosSDKController(new SinConexion(), NullLogger<PedidosSDKController>.Instance) { ControllerContext = Contexto() };

        Assert.Equal("Error generando la vista previa", Error(await c.VistaPrevia(5)));
    }

    [Fact]
    public async Task LaReimpresionDeLaVentaSinBaseResponde500ConSuMensaje()
    {
        var c = new VentasSDKController(new SinConexion(), NullLogger<VentasSDKController>.Instance) { ControllerContext = Contexto() };

        Assert.Equal("No se pudo reimprimir el documento.", Error(await c.ReimprimirDocumento(5)));
    }
}
