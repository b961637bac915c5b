using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>The camera, location and authorised-zone settings (part .32): what they refuse before writing.</summary>
public class AsistenciaAjustesRostroGeoTests
{
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=2"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    private static string? Mensaje(IActionResult r) =>
        Assert.IsType<BadRequestObjectResult>(r).Value!.GetType().GetProperty("mensaje")!.GetValue(((BadRequestObjectResult)r).Value) as string;

    [Fact]
    public async Task Camara_rechaza_un_umbral_fuera_de_rango_y_encenderla_sin_permiso()
    {
        var c = Controlador();
        Assert.Contains("tolerancia", Mensaje(await c.GuardarConfigRostro(new() { Activo = false, Umbral = 0.2 })));
        Assert.Contains("permiso", Mensaje(await c.GuardarConfigRostro(new() { Activo = true, Umbral = 0.6 })));
    }

    [Fact]
    public async Task Localizacion_rechaza_recordatorios_de_menos_de_cinco_minutos()
    {
        var d = new AsistenciaController.CfgWaDto { Minutos = 3, Radio = 100, PrecisionMax = 50, RecMin = 4 };
        Assert.Equal("Datos incorrectos.", Mensaje(await Controlador().GuardarConfigGeo(d)));
    }

    [Fact]
    public async Task Zona_autorizada_pide_una_fecha_AAAA_MM_DD()
    {
        var r = await Controlador().ZonaAutorizada(new AsistenciaController.ZonaDto { Zona = "31/12/2026" });
        Assert.Contains("AAAA-MM-DD", Mensaje(r));
    }
}
