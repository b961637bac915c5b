/*
 * Covers ComprasFlujoController's input checks and static helpers with no database or bridge
 * reachable. XML upload and price endpoints refuse incomplete bodies, and file imports and
 * downloads check names and ids. The static helpers build bridge routes, read OpToken values and
 * summarize a price submission. The payload and UUID checks call UuidDe and ConstruirPayloadCompra
 * on a fixed CFDI, and PdfFijo returns a preset document or null so the purchase-order PDF action
 * can be driven both ways.
 */
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Compras;

public class ComprasFlujoControllerTests
{
    private sealed class Cadena(string cs) : IConnectionStringAccessor
    {
        public string GetConexionIBC() => cs;
    }

    /// <summary>
    /// Returns the given document as is, so passing null makes GenerarAsync complete with null.
    /// </summary>
    private sealed class PdfFijo(OrdenCompraDocumento? doc) : IOrdenCompraPdfService
    {
        public Task<OrdenCompraDocumento> GenerarAsync(long ocId) => Task.FromResult(doc!);
    }

    private static ComprasFlujoController Controlador(string cs = "") =>
        new(new Cadena(cs), null!, NullLogger<ComprasFlujoController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
        };

    private static JsonElement Json(string s) => JsonDocument.Parse(s).RootElement.Clone();

    private const string Cfdi = """
        <cfdi:Comprobante xmlns:cfdi="http://www.sat.gob.mx/cfd/4" xmlns:tfd="http://www.sat.gob.mx/TimbreFiscalDigital" Total="1160.50" Moneda="MXN" Fecha="2025-03-01T10:00:00">
          <cfdi:Emisor Rfc="aaa010101aaa" /><cfdi:Receptor Rfc="BBB020202BBB" />
          <cfdi:Complemento><tfd:TimbreFiscalDigital UUID="6f9619ff-8b86-d011-b42d-00c04fc964ff" /></cfdi:Complemento>
        </cfdi:Comprobante>
        """;

    [Fact]
    public async Task CargarXml_SinXml_Responde400SinLlamarAlBridge()
    {
        // xml holds a number rather than a string, so the request is refused with 400.
        var r = await Controlador().CargarXml(Json("""{"xml": 5}"""));
        Assert.Equal(400, Assert.IsType<BadRequestObjectResult>(r).StatusCode);
    }

    [Fact]
    public void PayloadDeCompra_SeLeeDelXmlConElUuidDelTimbre()
    {
        // The lowercase UUID in the timbre comes back uppercased. The payload carries the
        // uppercased emitter and receiver RFCs, the Total as a decimal, and the operation id 7
        // passed in.
        Assert.Equal("6F9619FF-8B86-D011-B42D-00C04FC964FF", C.UuidDe(Cfdi));
        var p = C.ConstruirPayloadCompra(Cfdi, 7, "U-1");
        Assert.Equal(("AAA010101AAA", "BBB020202BBB", 1160.50m, 7L), (p.RfcEmisor, p.RfcReceptor, p.Total, p.OperacionId));
    }

    [Fact]
    public async Task GuardarPrecioProveedor_PideProveedorYProducto_YSinBaseResponde503()
    {
        var c = Controlador();
        // With only supplierId the request is refused. Adding filaXmlId passes validation, and the
        // empty connection string then yields 503.
        Assert.IsType<BadRequestObjectResult>(await c.GuardarPrecioProveedor(Json("""{"supplierId": 3}""")));
        var r = await c.GuardarPrecioProveedor(Json("""{"supplierId": 3, "filaXmlId": 9}"""));
        Assert.Equal(503, Assert.IsType<ObjectResult>(r).StatusCode);
    }

    [Fact]
    public async Task ImportarPrecios_SoloAceptaCsvOXlsx()
    {
        // The connection string is non-empty, so the 400 here comes from the .txt extension, and
        // the message lists .csv among the accepted types.
        var archivo = new FormFile(new MemoryStream(Encoding.UTF8.GetBytes("a,b")), 0, 3, "file", "lista.txt");
        var r = await Controlador("Server=nadie").ImportarPreciosProveedor(5, archivo, "commit");
        Assert.Contains(".csv", JsonSerializer.Serialize(Assert.IsType<BadRequestObjectResult>(r).Value));
    }

    [Fact]
    public async Task DescargarXml_RechazaUuidInvalido_YSinArchivoResponde404()
    {
        var c = Controlador();
        // A value that is not a UUID is refused with 400. A valid but random UUID has no stored
        // file and yields 404.
        Assert.IsType<BadRequestObjectResult>(await c.DescargarXmlCompra("../../etc/passwd"));
        Assert.IsType<NotFoundObjectResult>(await c.DescargarXmlCompra(Guid.NewGuid().ToString()));
    }

    [Fact]
    public void RutaDelBridge_LlevaElOpTokenSoloSiEsValido()
    {
        // A valid token is appended with & because the path already has a query. A token
        // containing a space and & is dropped, and the path is returned unchanged. OpTokenDe
        // returns null for a token with a space.
        Assert.Equal("/api/a?x=1&OpToken=T-1", ComprasFlujoController.RutaConOp("/api/a?x=1", "T-1"));
        Assert.Equal("/api/a", ComprasFlujoController.RutaConOp("/api/a", "mal token&x=1"));
        Assert.Null(ComprasFlujoController.OpTokenDe(Json("""{"OpToken": "a b"}""")));
    }

    [Fact]
    public async Task PdfDeOc_SinPdfSirveElHtml_YOcInexistenteEs404()
    {
        var c = Controlador();
        // A null document means the order does not exist, so the answer is 404. A document with
        // only Html is served as HTML content.
        Assert.IsType<NotFoundObjectResult>(await c.ObtenerPdfOc(1, new PdfFijo(null)));
        var r = await c.ObtenerPdfOc(1, new PdfFijo(new OrdenCompraDocumento { Html = "<p>OC</p>" }));
        Assert.Equal("<p>OC</p>", Assert.IsType<ContentResult>(r).Content);
    }

    /// <summary>
    /// Traced cases: all ok is PROCESADO, and ok mixed with rejected or pending lines is PARCIAL.
    /// Only rejected and errored lines give RECHAZADO. No ok lines with pending ones left gives
    /// null.
    /// </summary>
    [Theory]
    [InlineData(3, 0, 0, 0, "PROCESADO")]
    [InlineData(3, 1, 0, 0, "PARCIAL")]
    [InlineData(1, 0, 0, 2, "PARCIAL")]
    [InlineData(0, 2, 1, 0, "RECHAZADO")]
    [InlineData(0, 1, 0, 4, null)]
    public void EstadoDelEnvioDePrecios_SegunSusLineas(int ok, int rech, int err, int pend, string? esperado) =>
        Assert.Equal(esperado, ComprasFlujoController.EstadoSubmit(ok, rech, err, pend));

    [Fact]
    public async Task CompraMostrador_SoloAtiendeCantidadesEntreCeroY5419()
    {
        var c = Controlador();
        // Zero and a quantity one cent above the upper bound are both refused with 400 before the
        // database is touched.
        Assert.IsType<BadRequestObjectResult>(await c.MostradorAtender(new ComprasFlujoController.ReqLineaReq { LineaId = 1, CantidadCompra = 0m }, 4));
        Assert.IsType<BadRequestObjectResult>(await c.MostradorAtender(new ComprasFlujoController.ReqLineaReq { LineaId = 1, CantidadCompra = 5419.01m }, 4));
    }
}
