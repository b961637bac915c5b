/*
 * Tests the bulk and import actions of ProductosSDKController built over an empty connection
 * string, and ProductosSDKExcelParser on its own. Estado pulls the status code out of an action
 * result. The parser test writes a one-row workbook in memory to see which import mode the parser
 * reports.
 */
using EnlaceComercialPro.Modulos.Inventarios.Controllers;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;
using MiniExcelLibs;

namespace EnlaceComercialPro.Tests.Inventarios;

// The product pieces PrecioGeneral, ImportacionEjecutar, ImportacionPrevia, ListaExistencias,
// MasivoCaractAplicar and PreciosMasivo joined to the built controller: each request below is
// refused before any row is read or written.
public class ProductosSdkMasivoEImportarTests
{
    private static ProductosSDKController Controlador() => new(new SinConexion(), NullLogger<ProductosSDKController>.Instance);

    /// <summary>
    /// Casts to ObjectResult, so any other result type throws; a null status code is read as 0.
    /// </summary>
    private static int Estado(IActionResult r) => ((ObjectResult)r).StatusCode ?? 0;

    [Fact]
    public async Task ElCambioMasivoDeCaracteristicasSinVistaPreviaSeRechaza()
    {
        var req = new ProductosSDKController.MasivoCaractReq
        {
            Filtro = new ProductosSDKController.MasivoPreciosFiltro { IDs = new List<long> { 7 } },
            Cambios = { new ProductosSDKController.CaractCambio { Campo = "Category1", ValorTexto = "Tornillos" } },
        };
        // The request has a product filter and a change but nothing from a previous preview, and
        // the answer is 409 Conflict.
        Assert.Equal(StatusCodes.Status409Conflict, Estado(await Controlador().ApplyMasivoCaractAsync(req)));
    }

    [Fact]
    public async Task LaVistaPreviaDeCaracteristicasSinFiltroExigeConfirmarTodos()
    {
        var req = new ProductosSDKController.MasivoCaractReq
        {
            Cambios = { new ProductosSDKController.CaractCambio { Campo = "Category1", ValorTexto = "Tornillos" } },
        };
        // There is no filter and ConfirmarTodos is not set, so the preview is refused.
        Assert.IsType<BadRequestObjectResult>(await Controlador().PreviewMasivoCaractAsync(req));
    }

    [Fact]
    public async Task ElMasivoDePreciosSinTokenSeRechaza()
    {
        var req = new ProductosSDKController.MasivoPreciosReq { Campo = "PriceList", Operacion = "porcentaje", Valor = 10, ConfirmarTodos = true };
        // Setting ConfirmarTodos is not enough: without a token the bulk price change still gets
        // 409.
        Assert.Equal(StatusCodes.Status409Conflict, Estado(await Controlador().PreciosMasivo(req)));
    }

    [Fact]
    public async Task DeshacerUnaImportacionExigeUnLoteValido()
        => Assert.IsType<BadRequestObjectResult>(await Controlador().DeshacerImportacion(0));

    [Fact]
    public async Task LaImportacionJsonSinFilasSeRechaza()
        => Assert.IsType<BadRequestObjectResult>(await Controlador().ImportarRegistroPro(new ImportEjecutarReq()));

    [Fact]
    public async Task UnArchivoXlsxQueNoEsZipSeRechaza()
    {
        // An .xlsx file is a zip container, so plain text under that name is refused with a bad
        // request.
        var bytes = "no es un libro"u8.ToArray();
        var archivo = new FormFile(new MemoryStream(bytes), 0, bytes.Length, "archivo", "productos.xlsx");
        Assert.IsType<BadRequestObjectResult>(await Controlador().Importar(archivo));
    }

    [Theory]
    [InlineData(false, "simple")]
    [InlineData(true, "completo")]
    public async Task LaHojaSinClavesSeImportaEnModoSimple(bool conClave, string modo)
    {
        var fila = new Dictionary<string, object> { ["producto"] = "Tornillo 3/8" };
        // The sku column is added only when conClave is true. Without a key column the parser
        // reports "simple", and with one it reports "completo".
        if (conClave) fila["sku"] = "TOR-38";
        var ms = new MemoryStream();
        ms.SaveAs(new List<Dictionary<string, object>> { fila });
        ms.Position = 0;
        var (filas, leido, _) = await ProductosSDKExcelParser.ParseAsync(ms);
        Assert.Single(filas);
        Assert.Equal(modo, leido);
    }

    [Fact]
    public async Task LosPreciosDeCatalogoExigenUnProductoValido()
        => Assert.IsType<BadRequestObjectResult>(await Controlador().GetProductoPreciosCatalogo(0));

    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }
}
