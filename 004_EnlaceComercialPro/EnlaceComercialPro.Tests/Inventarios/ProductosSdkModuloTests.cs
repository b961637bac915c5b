/*
 * Tests the argument checks of ProductosSDKController's product-edit actions. Campo reads a named
 * property from the result value by reflection, so each test can check the error code or message
 * that a rejection carries.
 */
using EnlaceComercialPro.Modulos.Inventarios.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Inventarios;

// The module's product pieces joined to the built controller: each request below is refused or
// fails before any row is read or written.
public class ProductosSdkModuloTests
{
    private static ProductosSDKController Controlador() => new(new SinConexion(), NullLogger<ProductosSDKController>.Instance);

    private static object? Campo(IActionResult r, string nombre)
    {
        var v = ((ObjectResult)r).Value!;
        // If the property does not exist, GetProperty returns null and the GetValue call throws.
        return v.GetType().GetProperty(nombre)!.GetValue(v);
    }

    [Fact]
    public async Task LosDatosGeneralesSinClaveSeRechazan()
    {
        // Without ProductKey the update is refused with PRODUCT_KEY_REQUIRED.
        var r = await Controlador().ActualizarGeneral(5, new ProductosSDKController.GeneralReq { ProductName = "Tornillo" });
        Assert.IsType<BadRequestObjectResult>(r);
        Assert.Equal("PRODUCT_KEY_REQUIRED", Campo(r, "error"));
    }

    [Theory]
    [InlineData(2L, "T-1", "INVALID_PRODUCT_TYPE")]
    [InlineData(1L, "T<1>", "INVALID_PRODUCT_KEY_CHARACTERS")]
    public async Task LosDatosGeneralesValidanTipoYCaracteresDeLaClave(long tipo, string clave, string error)
    {
        var req = new ProductosSDKController.GeneralReq { ProductKey = clave, ProductName = "Tornillo", ProductTypeID = tipo };
        Assert.Equal(error, Campo(await Controlador().ActualizarGeneral(5, req), "error"));
    }

    [Theory]
    [InlineData(101, "01")]
    [InlineData(16, "04")]
    public async Task LosImpuestosBaseFueraDeRangoOConObjetoInvalidoSeRechazan(decimal iva, string objeto)
    {
        var req = new ProductosSDKController.ImpuestoBaseReq { TaxPerc = iva, ObjetoImpuesto = objeto };
        Assert.IsType<BadRequestObjectResult>(await Controlador().ActualizarImpuestosBase(5, req));
    }

    [Fact]
    public async Task LaLogisticaConMaximoMenorAlMinimoSeRechaza()
    {
        // A minimum of 10 with a maximum of 5 is refused with this message.
        var req = new ProductosSDKController.LogisticaReq { QtyMinimum = 10, QtyMax = 5 };
        var r = await Controlador().ActualizarLogistica(5, req);
        Assert.Equal("El máximo no puede ser menor al mínimo.", Campo(r, "error"));
    }

    [Fact]
    public async Task LaConfiguracionDeMatrizSinCuerpoSeRechazaYSinBaseRespondeErrorDeDatos()
    {
        // A null body is refused with 400. An empty body passes the checks, fails at the data
        // layer and gets 500 with DB_ERROR.
        Assert.IsType<BadRequestObjectResult>(await Controlador().ActualizarMatrixConfig(5, null));
        var r = Assert.IsType<ObjectResult>(await Controlador().ActualizarMatrixConfig(5, new ProductosSDKController.MatrixConfigReq()));
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("DB_ERROR", Campo(r, "error"));
    }

    [Fact]
    public async Task LosDocumentosDelProductoSinBaseRespondenElErrorGenerico()
    {
        // The failure answers with ok set to false and a generic message instead of the exception
        // details.
        var r = Assert.IsType<ObjectResult>(await Controlador().GetDocumentosProducto(5, 0));
        Assert.Equal(500, r.StatusCode);
        Assert.Equal(false, Campo(r, "ok"));
        Assert.Equal("Error interno al consultar los documentos del producto.", Campo(r, "error"));
    }

    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }
}
