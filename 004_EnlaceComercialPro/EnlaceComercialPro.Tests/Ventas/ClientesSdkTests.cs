/*
 * Exercises ClientesSdkController with three null constructor dependencies and a null logger, so
 * every expected answer must come before those dependencies are used. One test builds a one-page
 * PDF in memory with PdfPig, uploads it to ProcesarCSF as a form file and reads the fields back
 * from the serialized result. The other tests cover an upload that is not a PDF, customer records
 * refused for their RFC, postal code or ID, and the standalone RFC validator together with the
 * customer page view.
 */
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace EnlaceComercialPro.Tests.Ventas;

public class ClientesSdkTests
{
    private static ClientesSdkController Controlador(IServiceProvider sp) =>
        new(null!, null!, null!, NullLogger<ClientesSdkController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { RequestServices = sp } }
        };

    /// <summary>
    /// The cast throws InvalidCastException for any result that is not an ObjectResult. Default
    /// System.Text.Json options keep property names as they are declared, which is why the
    /// assertions look for lowercase names such as rfc.
    /// </summary>
    private static string Json(IActionResult r) => JsonSerializer.Serialize(((ObjectResult)r).Value);

    [Fact]
    public void LaConstanciaFiscalEnPdfDaRfcCodigoPostalEstatusYTipoDePersona()
    {
        var b = new PdfDocumentBuilder();
        var f = b.AddStandard14Font(Standard14Font.Helvetica);
        // Every field is on one line of 8-point text, so the parser has to pick each label and its
        // value out of a single run of text.
        b.AddPage(PageSize.A4).AddText("RFC: ABC010101AB1 Nombre: ACME Codigo Postal: 01000 Estatus en el padron: ACTIVO", 8, new PdfPoint(20, 700), f);
        var pdf = b.Build();
        var archivo = new FormFile(new MemoryStream(pdf), 0, pdf.Length, "file", "csf.pdf");

        // The test method is synchronous, so .Result blocks on the task instead of awaiting it.
        var json = Json(Controlador(PortalHost.Instancia.Fabrica.Services).ProcesarCSF(archivo).Result);

        Assert.Contains("\"rfc\":\"ABC010101AB1\"", json);
        Assert.Contains("\"cp\":\"01000\"", json);
        Assert.Contains("\"estatusPadron\":\"ACTIVO\"", json);
        // The test expects both the raw status text and a boolean flag derived from it.
        Assert.Contains("\"activo\":true", json);
        // Twelve characters: a company, and with no regime found in the text, the company default.
        Assert.Contains("\"tipoPersona\":\"Persona Moral\"", json);
        Assert.Contains("\"regimen\":\"sVPV\"", json);
    }

    [Fact]
    public async Task UnArchivoQueNoEsPdfSeRechazaPorSusPrimerosBytes()
    {
        var texto = Encoding.ASCII.GetBytes("hola, no soy un PDF");
        var r = await Controlador(PortalHost.Instancia.Fabrica.Services)
            .ProcesarCSF(new FormFile(new MemoryStream(texto), 0, texto.Length, "file", "x.pdf"));

        // The file name ends in .pdf, so the rejection must come from the content, and the message
        // must mention magic bytes.
        Assert.Contains("magic bytes", Json(Assert.IsType<BadRequestObjectResult>(r)));
    }

    [Fact]
    public async Task UnClienteSeRechazaAntesDelPuentePorRfcCodigoPostalOSerElPublicoEnGeneral()
    {
        var c = Controlador(PortalHost.Instancia.Fabrica.Services);
        JsonElement Cuerpo(string s) => JsonDocument.Parse(s).RootElement;

        // This RFC differs from the valid ABC0101019A6 only in its last character, and the error
        // has to mention the homoclave.
        Assert.Contains("homoclave", Json(Assert.IsType<BadRequestObjectResult>(
            await c.GuardarClienteSDK(Cuerpo("""{"rfc":"ABC0101019A4"}""")))));
        // Upper-case keys and hyphens in the RFC are used here, and the expected failure is the
        // postal code, which has only four digits.
        Assert.Contains("debe tener 5", Json(Assert.IsType<BadRequestObjectResult>(
            await c.GuardarClienteSDK(Cuerpo("""{"RFC":"ABC-010101-9A6","Direccion":{"CodigoPostal":"1000"}}""")))));
        // The RFC and postal code are valid, yet ID 1 is refused with status 403, returned as an
        // ObjectResult.
        Assert.Equal(403, Assert.IsType<ObjectResult>(
            await c.GuardarClienteSDK(Cuerpo("""{"RFC":"ABC0101019A6","ID":1,"Direccion":{"CodigoPostal":"01000"}}"""))).StatusCode);
        // Blocking with only an ID and unblocking with a null request must both give 400 instead
        // of throwing.
        Assert.IsType<BadRequestObjectResult>(await c.BloquearCliente(new ClientesSdkController.BloqueoClienteRequest { BusinessEntityID = 1 }));
        Assert.IsType<BadRequestObjectResult>(await c.DesbloquearCliente(null!));
    }

    [Fact]
    public void LaValidacionDeRfcNoGuardaNada_YLaPaginaSeEncuentra()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var c = Controlador(scope.ServiceProvider);

        // Lowercase input with hyphens still counts as valid, and its 12 remaining characters give
        // Persona Moral.
        var json = Json(c.ValidarRfc(new ClientesSdkController.ValidarRfcRequest { Rfc = "abc-010101-9a6" }));
        Assert.Contains("\"esValido\":true", json);
        Assert.Contains("\"tipoPersona\":\"Persona Moral\"", json);

        var v = Assert.IsType<ViewResult>(c.ClientesSDK());
        Assert.True(scope.ServiceProvider.GetRequiredService<IRazorViewEngine>().GetView(null, v.ViewName!, isMainPage: true).Success);
    }
}
