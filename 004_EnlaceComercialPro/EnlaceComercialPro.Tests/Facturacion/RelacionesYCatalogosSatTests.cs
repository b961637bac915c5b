/*
 * Checks that CrearRelacion and ObtenerCatalogoSat reject bad input with a controller whose
 * dependencies are all null, before anything would need them.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Facturacion.Controllers;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Facturacion;

/// <summary>Relating CFDIs and the SAT catalogues of FacturasSDKController (its CatalogoSatYRelaciones piece), up to the bridge and the database.</summary>
public class RelacionesYCatalogosSatTests
{
    private static FacturasSDKController Controlador()
        => new(NullLogger<FacturasSDKController>.Instance, null!, null!, null!, null!, null!);

    /// <summary>
    /// Casting to ObjectResult lets Campo read the value of both 400 and 404 results.
    /// </summary>
    private static string Campo(IActionResult r, string campo)
        => JsonSerializer.SerializeToElement(((ObjectResult)r).Value).GetProperty(campo).GetString()!;

    [Fact]
    public async Task Crear_relacion_valida_ids_y_tipo_antes_de_todo()
    {
        var sinIds = await Controlador().CrearRelacion(JsonSerializer.SerializeToElement(new { documentId = 5 }));
        // Both ids are present, but relation type "08" is rejected with "error".
        var tipo = await Controlador().CrearRelacion(JsonSerializer.SerializeToElement(new { documentId = 5, sourceDocumentId = 9, tipoRelacion = "08" }));

        Assert.IsType<BadRequestObjectResult>(sinIds);
        Assert.Equal("Tipo de relación no válido", Campo(tipo, "error"));
    }

    [Fact]
    public async Task Un_catalogo_SAT_fuera_de_la_lista_no_llega_al_bridge()
    {
        // The name is trimmed and lower-cased before it is checked, and the message shows it in
        // that form.
        var r = await Controlador().ObtenerCatalogoSat(" NoExiste ");

        Assert.Equal("Catálogo no soportado: noexiste", Campo(Assert.IsType<NotFoundObjectResult>(r), "mensaje"));
    }
}
