/*
 * Checks the body validation of GenerarFactura: a missing presupuestoId, an empty lineas array and
 * an out-of-range iva each give 400 with a code under "message". A controller with null
 * dependencies is enough for these checks.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Facturacion.Controllers;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Facturacion;

public class FacturasSDKGenerarTests
{
    // The checks before the bridge call need neither the bridge nor the database.
    private static FacturasSDKController Controlador()
        => new(NullLogger<FacturasSDKController>.Instance, null!, null!, null!, null!, null!);

    /// <summary>
    /// Fails the test unless the action returns 400, then returns the "message" text.
    /// </summary>
    private static async Task<string> Mensaje400(string cuerpo)
    {
        var r = await Controlador().GenerarFactura(JsonSerializer.Deserialize<JsonElement>(cuerpo));
        var bad = Assert.IsType<BadRequestObjectResult>(r);
        return JsonSerializer.SerializeToElement(bad.Value).GetProperty("message").GetString()!;
    }

    [Fact]
    public async Task Generar_pide_presupuesto_y_lineas()
    {
        Assert.Equal("PRESUPUESTO_ID_REQUERIDO", await Mensaje400("{\"lineas\":[{\"cantidad\":1}]}"));
        Assert.Equal("SIN_LINEAS", await Mensaje400("{\"presupuestoId\":7,\"lineas\":[]}"));
    }

    [Fact]
    public async Task Generar_rechaza_iva_fuera_de_rango()
    {
        // An iva of 101 is out of range. Only the "VALIDATION_ERROR" prefix is checked, so any
        // detail after it may change.
        var m = await Mensaje400("{\"presupuestoId\":7,\"lineas\":[{\"cantidad\":1,\"precio\":10,\"iva\":101}]}");
        Assert.StartsWith("VALIDATION_ERROR", m);
    }
}
