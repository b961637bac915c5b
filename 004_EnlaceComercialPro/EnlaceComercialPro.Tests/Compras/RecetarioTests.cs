/*
 * Checks the recipe controller's input validation and two helpers that need no database.
 * Controlador builds RecetarioController over an empty connection string, so every rejection
 * asserted here must happen before a query, and a request that passes validation surfaces as a
 * status 500. Mensaje reads the "mensaje" property from any ObjectResult. ReceUtil.Agrupar groups
 * imported rows by recipe and validates their category. RecetarioMenus.Explosion turns a menu's
 * dishes into insumo quantities.
 */
using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace EnlaceComercialPro.Tests.Compras;

public class RecetarioTests
{
    private static RecetarioController Controlador() => new(new SinConexion(), NullLogger<RecetarioController>.Instance)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
    };

    private static string? Mensaje(IActionResult r)
    {
        var o = Assert.IsAssignableFrom<ObjectResult>(r);
        // The result value is an anonymous object, so the property is read through reflection. The
        // result is null if "mensaje" is not a string.
        return o.Value!.GetType().GetProperty("mensaje")!.GetValue(o.Value) as string;
    }

    [Fact]
    public async Task Importar_sin_archivo_responde_400()
    {
        var r = await Controlador().Importar(null);
        Assert.IsType<BadRequestObjectResult>(r);
        Assert.Equal("Falta el archivo.", Mensaje(r));
    }

    [Fact]
    public async Task Importar_rechaza_lo_que_no_es_xlsx()
    {
        // The content is only two bytes; the ".csv" file name is what the assertion expects to be
        // rejected.
        var f = new FormFile(new MemoryStream(new byte[] { 1, 2 }), 0, 2, "archivo", "recetas.csv");
        var r = await Controlador().Importar(f);
        Assert.Equal("El archivo debe ser .xlsx.", Mensaje(r));
    }

    [Fact]
    public async Task GuardarInsumo_rechaza_costo_negativo()
    {
        // The second positional value is a negative cost, which must be refused with a 400.
        var r = await Controlador().GuardarInsumo(new RecetarioController.InsumoReq(7, -1m, null, null, null, null, null));
        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public async Task Cotizacion_exige_dias_de_siguiente_compra()
    {
        // The request has no positive days-to-next-purchase value, and the expected message is
        // matched word for word.
        var r = await Controlador().Cotizacion(7, new RecetarioController.CotReq(3, 10m, "KG", null, "1001", null));
        Assert.Equal("Indica cuántos días tarda la siguiente compra (mayor que 0).", Mensaje(r));
    }

    [Fact]
    public async Task GuardarReceta_sin_ingredientes_responde_400()
    {
        // An empty ingredient list is rejected before the name or category matter.
        var r = await Controlador().GuardarReceta(new RecetarioController.RecetaReq(null, "Arroz", "GUARNICION", null, null, new List<RecetarioController.EcReq>()));
        Assert.Equal("La receta debe tener al menos un ingrediente.", Mensaje(r));
    }

    // POST api/recetario/{id}/equivalencia (the Equivalencia piece): packaging-unit equivalence of an insumo.
    [Fact]
    public async Task EquivalenciaUnidad_valida_unidad_de_tres_letras_y_factor_solo_al_agregar()
    {
        // " kg ", padded and two letters, fails the unit check. "cja" with factor 0 fails the
        // factor check because this request adds an equivalence.
        Assert.Equal("unidad_invalida", Mensaje(await Controlador().Equivalencia(7, new RecetarioController.EquivUnidadReq(" kg ", 2m, false))));
        Assert.Equal("factor_invalido", Mensaje(await Controlador().Equivalencia(7, new RecetarioController.EquivUnidadReq("cja", 0m, false))));
        // Removing takes any factor, so the request reaches the database, which is not there.
        var quitar = await Controlador().Equivalencia(7, new RecetarioController.EquivUnidadReq("cja", 0m, true));
        Assert.Equal(500, Assert.IsAssignableFrom<ObjectResult>(quitar).StatusCode);
    }

    [Fact]
    public void Agrupar_une_lineas_por_receta_y_valida_su_categoria()
    {
        // Builds one import row: the recipe ID, an editable line with its category and a
        // placeholder insumo, and an empty extra-field map.
        static (string, RecetasFlujoExcel.Editable, Dictionary<string, string>) L(string id, string? cat)
            => (id, new RecetasFlujoExcel.Editable { CategoriaPlanta = cat, Insumo = "x" }, new Dictionary<string, string>());
        // Recipe 10 has SOPAS and sopas, which agree when case is ignored, so it is valid with 2
        // lines. Recipe 11 mixes GUISOS and POSTRES, so it is invalid, and its Linea is 2, the
        // position of its first row.
        var (recs, _) = ReceUtil.Agrupar(new() { L("10", "SOPAS"), L("11", "GUISOS"), L("10", "sopas"), L("11", "POSTRES") });
        Assert.Equal(2, recs.Count);
        Assert.True(recs[0].Cat.Valido);
        Assert.Equal(2, recs[0].Lineas.Count);
        Assert.False(recs[1].Cat.Valido);
        Assert.Equal(2, recs[1].Linea);
    }

    [Fact]
    public void Explosion_de_menu_escala_por_porciones_y_rendimiento()
    {
        var platillos = new[]
        {
            new DetRow { RecetaID = 1, Porciones = 20, Tiempo = "Comida" },
            new DetRow { RecetaID = 1, Porciones = 10, Tiempo = "Cena" }
        };
        var ing = new[] { new IngRow { RecetaID = 1, InsumoID = 5, Cantidad = 2m, Unidad = "KG" } };
        // Recipe 1 yields 10 portions. For all sittings: (20 + 10) / 10 × 2 = 6 KG. Filtering on
        // "comida" keeps the "Comida" dish only: 20 / 10 × 2 = 4 KG, so the filter ignores case.
        var todo = RecetarioMenus.Explosion(platillos, new Dictionary<int, int> { [1] = 10 }, ing, null);
        Assert.Equal(6m, todo[(5, "KG")]);
        var comida = RecetarioMenus.Explosion(platillos, new Dictionary<int, int> { [1] = 10 }, ing, new[] { "comida" });
        Assert.Equal(4m, comida[(5, "KG")]);
    }

    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }
}
