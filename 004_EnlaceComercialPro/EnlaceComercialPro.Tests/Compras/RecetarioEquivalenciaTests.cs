using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace EnlaceComercialPro.Tests.Compras;

// POST api/recetario/{id}/equivalencia (RecetarioController.3): packaging-unit equivalence of an insumo.
public class RecetarioEquivalenciaTests
{
    private static RecetarioController Controlador() => new(new SinConexion(), NullLogger<RecetarioController>.Instance)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
    };

    private static string? Mensaje(IActionResult r) =>
        Assert.IsAssignableFrom<ObjectResult>(r).Value!.GetType().GetProperty("mensaje")!.GetValue(((ObjectResult)r).Value) as string;

    [Fact]
    public async Task Equivalencia_valida_unidad_de_tres_letras_y_factor_solo_al_agregar()
    {
        Assert.Equal("unidad_invalida", Mensaje(await Controlador().Equivalencia(7, new RecetarioController.EquivUnidadReq(" kg ", 2m, false))));
        Assert.Equal("factor_invalido", Mensaje(await Controlador().Equivalencia(7, new RecetarioController.EquivUnidadReq("cja", 0m, false))));
        // Removing takes any factor, so the request reaches the database, which is not there.
        var quitar = await Controlador().Equivalencia(7, new RecetarioController.EquivUnidadReq("cja", 0m, true));
        Assert.Equal(500, Assert.IsAssignableFrom<ObjectResult>(quitar).StatusCode);
    }

    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }
}
