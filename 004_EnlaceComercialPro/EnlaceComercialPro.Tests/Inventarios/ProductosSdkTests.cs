/*
 * Tests two ProductosSDKController actions that need no data. The import template download is read
 * back with MiniExcel to check its header and sample row, and the bulk price preview is checked
 * for refusing bad operations.
 */
using EnlaceComercialPro.Modulos.Inventarios.Controllers;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;
using MiniExcelLibs;

namespace EnlaceComercialPro.Tests.Inventarios;

public class ProductosSdkTests
{
    // Neither action below reaches the database, so no connection accessor is given.
    private static ProductosSDKController Controlador() => new(null!, NullLogger<ProductosSDKController>.Instance);

    [Fact]
    public void LaPlantillaDeImportacionTraeLasColumnasQueLeeLaImportacion()
    {
        var archivo = Assert.IsType<FileContentResult>(Controlador().DescargarPlantilla());
        // With useHeaderRow the first row supplies the keys, and Single asserts that the template
        // holds exactly one sample row.
        var fila = (IDictionary<string, object>)new MemoryStream(archivo.FileContents).Query(useHeaderRow: true).Single();
        Assert.Equal("PlantillaProductos.xlsx", archivo.FileDownloadName);
        Assert.Contains("ProductKey", fila.Keys);
        Assert.Contains("ClaveProdServ", fila.Keys);
        Assert.Equal("EJEMPLO-001", fila["ProductKey"]);
    }

    [Theory]
    [InlineData("redondear", 10)]
    [InlineData("fijo", -1)]
    public async Task UnCambioMasivoDePreciosInvalidoSeRechazaAntesDeLaBase(string operacion, decimal valor)
    {
        var req = new ProductosSDKController.MasivoPreciosReq { Operacion = operacion, Valor = valor };
        Assert.IsType<BadRequestObjectResult>(await Controlador().MasivoPreciosPreview(req));
    }
}
