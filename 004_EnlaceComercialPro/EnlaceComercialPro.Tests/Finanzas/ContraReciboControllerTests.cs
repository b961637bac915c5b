/*
 * Builds the root counter-receipt controller with only a temporary documents path and null for its
 * other dependencies, so each test covers a branch that answers before any database or service is
 * needed.
 */
using EnlaceComercialPro.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Finanzas;

/// <summary>The counter-receipt API (Controllers/ContraReciboController) where it works before the database.</summary>
public class ContraReciboControllerTests
{
    /// <summary>
    /// The null! arguments stand for services these branches never reach; a test that goes further
    /// needs real ones.
    /// </summary>
    private static ContraReciboController Controlador() => new(
        new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["Rutas:DocumentosLorlerel"] = Path.GetTempPath() }).Build(),
        null!, NullLogger<ContraReciboController>.Instance, null!)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
    };

    [Fact]
    public async Task Un_comprobante_que_no_es_pdf_se_rechaza_antes_de_leerlo()
    {
        var datos = "no soy un pdf"u8.ToArray();
        // The name ends in .pdf but the bytes do not, so the refusal comes from checking content,
        // not the extension.
        var archivo = new FormFile(new MemoryStream(datos), 0, datos.Length, "archivoPdf", "pago.pdf");

        var r = await Controlador().SubirComprobantePago(archivo);

        Assert.Contains("Solo se admiten PDFs", Assert.IsType<BadRequestObjectResult>(r).Value as string);
    }

    [Fact]
    public void Descargar_archivo_fuera_de_las_carpetas_de_documentos_se_prohibe()
    {
        // An absolute path outside the configured folder gets Forbid, while an empty path gets
        // NotFound.
        Assert.IsType<ForbidResult>(Controlador().DescargarArchivo("/etc/hostname"));
        Assert.IsType<NotFoundObjectResult>(Controlador().DescargarArchivo(""));
    }
}
