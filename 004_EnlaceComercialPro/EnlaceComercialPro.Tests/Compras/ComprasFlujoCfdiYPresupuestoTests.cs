/*
 * Calls ComprasFlujoController actions directly, with an empty connection string, a null second
 * dependency and an anonymous user, to pin down the checks that return before any database work.
 * The budget tests expect unknown axes, invalid months, same-month copies and non-positive amounts
 * to be refused with 400. The CFDI tests feed a fixed egreso invoice through ProcesarXml,
 * CapturaManual and ProcesarCaptura and expect each to refuse it or ask for a missing field. Only
 * ListarPorCliente gets far enough to fail on the empty connection, answering 500.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Compras;

public class ComprasFlujoCfdiYPresupuestoTests
{
    /// <summary>
    /// Hands the controller a fixed connection string; the empty one used here makes any real
    /// database call fail.
    /// </summary>
    private sealed class Cadena(string cs) : IConnectionStringAccessor
    {
        public string GetConexionIBC() => cs;
    }

    /// <summary>
    /// Each call builds a fresh controller whose HttpContext user has no identity, so actions that
    /// read the user see an anonymous principal.
    /// </summary>
    private static ComprasFlujoController Controlador() =>
        new(new Cadena(""), null!, NullLogger<ComprasFlujoController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal() } }
        };

    /// <summary>
    /// Clone copies the root element out of the parsed document so it stays valid independently of
    /// that JsonDocument, which is never disposed here.
    /// </summary>
    private static JsonElement Json(string s) => JsonDocument.Parse(s).RootElement.Clone();

    [Fact]
    public async Task Presupuesto_RechazaEjeDesconocidoAntesDeLaBase()
    {
        // An axis name the controller does not know is refused with 400, before the empty
        // connection string is ever used.
        Assert.IsType<BadRequestObjectResult>(await Controlador().ObtenerPresupuesto("PLANTA", 2025, 3));
    }

    [Fact]
    public async Task ListarPorCliente_SinBase_Responde500()
    {
        var r = await Controlador().ListarPorCliente(5);
        Assert.Equal(500, Assert.IsType<ObjectResult>(r).StatusCode);
    }

    /// <summary>
    /// TipoDeComprobante is E, an egreso, so every action below that requires an ingreso must
    /// refuse this invoice.
    /// </summary>
    private const string Cfdi = """
        <cfdi:Comprobante xmlns:cfdi="http://www.sat.gob.mx/cfd/4" xmlns:tfd="http://www.sat.gob.mx/TimbreFiscalDigital"
          TipoDeComprobante="E" Moneda="MXN" SubTotal="100" Total="116" Serie="A" Folio="7">
          <cfdi:Emisor Rfc="AAA010101AAA" Nombre="Proveedor" RegimenFiscal="601"/>
          <cfdi:Receptor Rfc="BBB010101BBB" UsoCFDI="G03"/>
          <cfdi:Conceptos><cfdi:Concepto Descripcion="Harina" Cantidad="1" ValorUnitario="100" Importe="100"/></cfdi:Conceptos>
          <cfdi:Complemento><tfd:TimbreFiscalDigital UUID="6F9619FF-8B86-D011-B42D-00C04FC964FF"/></cfdi:Complemento>
        </cfdi:Comprobante>
        """;

    private static string Cuerpo(object o) => JsonSerializer.Serialize(o);

    [Fact]
    public async Task ProcesarXml_SoloAceptaCfdiDeIngreso()
    {
        // The body wraps the XML in an object with an xml property. The refusal message names
        // ingreso as the only accepted type, and a truncated tag fails to parse and is also a 400.
        var r = await Controlador().ProcesarXml(Json(Cuerpo(new { xml = Cfdi })));
        Assert.Contains("solo se procesan comprobantes de ingreso", JsonSerializer.Serialize(Assert.IsType<BadRequestObjectResult>(r).Value));
        Assert.IsType<BadRequestObjectResult>(await Controlador().ProcesarXml(Json(Cuerpo(new { xml = "<no" }))));
    }

    [Fact]
    public async Task CapturaManual_PideOcYCfdiDeIngresoAntesDeBloquear()
    {
        // Without ocId the capture is refused first. With ocId 9 it gets as far as the invoice
        // type and is refused for not being an ingreso.
        Assert.IsType<BadRequestObjectResult>(await Controlador().CapturaManual(Json(Cuerpo(new { xml = Cfdi }))));
        var r = await Controlador().CapturaManual(Json(Cuerpo(new { ocId = 9, xml = Cfdi })));
        Assert.Contains("tipo ingreso", JsonSerializer.Serialize(Assert.IsType<BadRequestObjectResult>(r).Value));
    }

    [Fact]
    public async Task ProcesarCaptura_LeeElCfdiEnBase64YPideProveedor()
    {
        // The invoice travels base64 encoded in factura_pdf_b64 with one line item but no
        // supplier, and the expected refusal asks for the supplier.
        var b64 = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Cfdi));
        var r = await Controlador().ProcesarCaptura(Json(Cuerpo(new { factura_pdf_b64 = b64, partidas = new object[] { new { id_producto = 3 } } })));
        Assert.Contains("Seleccione el proveedor", JsonSerializer.Serialize(Assert.IsType<BadRequestObjectResult>(r).Value));
    }

    [Fact]
    public async Task PresupuestoCopiar_ValidaMesesAntesDeLaBase()
    {
        // Year 25 is rejected as invalid. Copying a month onto the same year and month is rejected
        // as the same month.
        var r = await Controlador().PresupuestoCopiar(new ComprasFlujoController.PresupuestoCopiarReq { AnioOrigen = 25, MesOrigen = 1, AnioDestino = 2025, MesDestino = 2 });
        Assert.Contains("inv", JsonSerializer.Serialize(Assert.IsType<BadRequestObjectResult>(r).Value));
        r = await Controlador().PresupuestoCopiar(new ComprasFlujoController.PresupuestoCopiarReq { AnioOrigen = 2025, MesOrigen = 2, AnioDestino = 2025, MesDestino = 2 });
        Assert.Contains("mismo mes", JsonSerializer.Serialize(Assert.IsType<BadRequestObjectResult>(r).Value));
    }

    [Fact]
    public async Task GuardarPresupuesto_ValidaPeriodoYMontoAntesDeLaBase()
    {
        // Month 13 is out of range, and a zero amount must be greater than zero; both are refused
        // before the connection string matters.
        var r = await Controlador().GuardarPresupuesto(new ComprasFlujoController.PresupuestoGuardarReq { IdEje = 1, Anio = 2025, Mes = 13, Monto = 10m });
        Assert.IsType<BadRequestObjectResult>(r);
        r = await Controlador().GuardarPresupuesto(new ComprasFlujoController.PresupuestoGuardarReq { IdEje = 1, Anio = 2025, Mes = 3, Monto = 0m });
        Assert.Contains("mayor a cero", JsonSerializer.Serialize(Assert.IsType<BadRequestObjectResult>(r).Value));
    }
}
