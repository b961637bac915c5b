using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>The absence record, the relay activation (part .10) and the time endpoint (SynoBex part .7).</summary>
public class AsistenciaActaYHoraTests
{
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=2"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    private static string? Mensaje(object? valor) => valor?.GetType().GetProperty("mensaje")?.GetValue(valor) as string;

    [Fact]
    public async Task Acta_sin_rango_de_fechas_lo_pide_antes_de_ir_a_la_base()
    {
        var r = Assert.IsType<BadRequestObjectResult>(await Controlador().Acta(7, new DateTime(2026, 12, 1), null));
        Assert.Contains("desde y hasta", Mensaje(r.Value));
    }

    [Fact]
    public async Task Activar_el_relay_es_solo_de_administradores()
    {
        var r = Assert.IsType<ObjectResult>(await Controlador().RelayActivar(new AsistenciaController.RelayActivarDto { LicenseKey = "X" }));
        Assert.Equal(403, r.StatusCode);
    }

    [Fact]
    public async Task Hora_sin_base_responde_un_500_sin_detalles()
    {
        var r = Assert.IsType<ObjectResult>(await Controlador().Hora());
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("Problema temporal.", Mensaje(r.Value));
    }
}
