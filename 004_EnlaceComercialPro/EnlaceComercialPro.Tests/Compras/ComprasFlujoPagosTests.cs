/*
 * Drives the payment, plant and XML-review actions of ComprasFlujoController with an empty
 * connection string and an authenticated user, so each test reaches only the validation that runs
 * first. Each action gets a JSON body that lacks one required piece or carries a bad value, and a
 * 400 is expected. The exception is a complete body, where the empty connection produces 503.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Compras;

/// <summary>The AsignarPlanta, AutorizarPago, DesautorizarPago, OrdenesYPago, PagoFacturas and RevisarXml pieces of
/// ComprasFlujoController: the checks each runs before the database.</summary>
public class ComprasFlujoPagosTests
{
    private sealed class Cadena(string cs) : IConnectionStringAccessor
    {
        public string GetConexionIBC() => cs;
    }

    /// <summary>
    /// The identity is given an authentication type, so the principal counts as authenticated and
    /// carries a Name claim for actions that need the current user.
    /// </summary>
    private static ComprasFlujoController Controlador() =>
        new(new Cadena(""), null!, NullLogger<ComprasFlujoController>.Instance)
        {
            ControllerContext = new ControllerContext
            {
                HttpContext = new DefaultHttpContext
                {
                    User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(System.Security.Claims.ClaimTypes.Name, "ana") }, "t"))
                }
            }
        };

    private static JsonElement Json(string s) => JsonDocument.Parse(s).RootElement.Clone();

    [Fact]
    public async Task AutorizarPago_DevuelveElRechazoDeLaAutorizacion()
    {
        // Cotizacion id 0 is refused by the authorization step, and that refusal comes back as
        // 400.
        var r = await Controlador().AutorizarPago(Json("""{"cotizacionId": 0, "fecha": "2025-03-01"}"""));
        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public async Task DesautorizarPago_PideElPagoYLaBase()
    {
        // Without pago_general_id the request is a 400. With it, the empty connection string gives
        // 503.
        Assert.IsType<BadRequestObjectResult>(await Controlador().DesautorizarPago(Json("""{"otro": 1}""")));
        var r = await Controlador().DesautorizarPago(Json("""{"pago_general_id": 9}"""));
        Assert.Equal(503, Assert.IsType<ObjectResult>(r).StatusCode);
    }

    [Fact]
    public async Task Plantas_PidenOrdenYPlanta()
    {
        var c = Controlador();
        // Assigning with only the order is refused, removing with only the plant is refused, and
        // batch removal with only the order is refused too.
        Assert.IsType<BadRequestObjectResult>(await c.AsignarPlanta(Json("""{"ordCompra": 5}""")));
        Assert.IsType<BadRequestObjectResult>(await c.DesasociarPlanta(Json("""{"planta": 2}""")));
        Assert.IsType<BadRequestObjectResult>(await c.DesasociarPlantaBatch(Json("""{"ordCompra": 5}""")));
    }

    /// <summary>
    /// Four failing bodies: an empty montos list, a zero amount, a document date far in the future,
    /// and a date not written as year-month-day.
    /// </summary>
    [Theory]
    [InlineData("""{"montos": []}""")]
    [InlineData("""{"montos": [{"docId": 3, "monto": 0}]}""")]
    [InlineData("""{"montos": [{"docId": 3, "monto": 10}], "fechaDocumento": "2999-01-01"}""")]
    [InlineData("""{"montos": [{"docId": 3, "monto": 10}], "fechaDocumento": "01/02/2025"}""")]
    public async Task Procesar_RevisaMontosYFechaAntesDeLaBase(string body)
    {
        Assert.IsType<BadRequestObjectResult>(await Controlador().Procesar(Json(body)));
    }

    [Fact]
    public async Task PagoProveedor_SinFacturasNoPagaNada()
    {
        // A body with only a comment names no invoices, so nothing is paid and 400 is returned.
        Assert.IsType<BadRequestObjectResult>(await Controlador().PagoProveedor(Json("""{"comentario": "x"}""")));
    }

    [Fact]
    public async Task RevisarXml_LeeElCfdiYPideElEmisor()
    {
        var c = Controlador();
        // Text that is not XML is refused. A Comprobante with a Total but no Emisor is refused
        // with a message about the emitter RFC. An ingreso CFDI sent to the payment-complement
        // review is refused as well.
        Assert.IsType<BadRequestObjectResult>(await c.RevisarXml(Json("""{"xmlContenido": "no es xml"}""")));
        const string sinEmisor = "<cfdi:Comprobante xmlns:cfdi='http://www.sat.gob.mx/cfd/4' Total='116.00' TipoDeComprobante='I'/>";
        var r = await c.RevisarXml(Json(JsonSerializer.Serialize(new { xmlContenido = sinEmisor })));
        Assert.Contains("RFC del emisor", JsonSerializer.Serialize(Assert.IsType<BadRequestObjectResult>(r).Value));
        const string ingreso = "<cfdi:Comprobante xmlns:cfdi='http://www.sat.gob.mx/cfd/4' TipoDeComprobante='I'><cfdi:Emisor Rfc='AAA010101AAA'/></cfdi:Comprobante>";
        Assert.IsType<BadRequestObjectResult>(await c.RevisarComplementoPago(Json(JsonSerializer.Serialize(new { xmlContenido = ingreso }))));
    }
}
