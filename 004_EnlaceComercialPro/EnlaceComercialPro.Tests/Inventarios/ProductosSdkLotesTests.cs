/*
 * Tests ProductosSDKController with an accessor that returns an empty connection string, so each
 * request is either refused by its argument checks or fails when it reaches the data layer.
 */
using EnlaceComercialPro.Modulos.Inventarios.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Inventarios;

public class ProductosSdkLotesTests
{
    private static ProductosSDKController Controlador() => new(new SinConexion(), NullLogger<ProductosSDKController>.Instance);

    [Fact]
    public async Task DeshacerUnLoteDeCaracteristicasSinIdValidoSeRechazaAntesDeLaBase()
    {
        // An id of 0 is refused with a bad request.
        Assert.IsType<BadRequestObjectResult>(await Controlador().UndoMasivoCaractAsync(0));
    }

    [Fact]
    public async Task LaBitacoraSinBaseRespondeErrorGenericoSinDetalleDeLaExcepcion()
    {
        // The data failure becomes a 500 whose error property holds a fixed message rather than
        // the exception text. The property is read by reflection.
        var r = Assert.IsType<ObjectResult>(await Controlador().Bitacora(7, 5000));
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("Error al consultar la bitacora del producto.", r.Value!.GetType().GetProperty("error")!.GetValue(r.Value));
    }

    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }
}
