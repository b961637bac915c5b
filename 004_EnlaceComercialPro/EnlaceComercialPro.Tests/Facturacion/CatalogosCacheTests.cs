/*
 * Checks that FacturasSDKController.GetCatalogos, with every dependency after the logger set to
 * null, answers 200 with an empty object array instead of failing.
 */
using EnlaceComercialPro.Modulos.Facturacion.Controllers;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Facturacion;

/// <summary>The cached catalogues of FacturasSDKController (its CatalogosBridge piece).</summary>
public class CatalogosCacheTests
{
    [Fact]
    public async Task Sin_bridge_los_catalogos_son_una_lista_vacia()
    {
        var c = new FacturasSDKController(NullLogger<FacturasSDKController>.Instance, null!, null!, null!, null!, null!);

        var r = await c.GetCatalogos();

        Assert.Empty(Assert.IsType<object[]>(Assert.IsType<OkObjectResult>(r).Value));
    }
}
