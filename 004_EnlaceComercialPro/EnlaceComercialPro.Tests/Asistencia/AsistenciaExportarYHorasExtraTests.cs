using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>The range export and the overtime decision endpoint (SynoBex part .10).</summary>
public class AsistenciaExportarYHorasExtraTests
{
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=2"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    private static string? Mensaje(object? valor) => valor?.GetType().GetProperty("mensaje")?.GetValue(valor) as string;

    [Fact]
    public async Task Exportar_admite_hasta_31_dias_naturales()
    {
        var r = Assert.IsType<BadRequestObjectResult>(
            await Controlador().Exportar(new DateTime(2026, 1, 1), new DateTime(2026, 2, 1), null, "json"));
        Assert.Contains("31 dias", Mensaje(r.Value));
    }

    [Fact]
    public async Task Horas_extra_sin_fecha_se_rechazan_y_sin_base_responden_502()
    {
        var c = Controlador();
        Assert.IsType<BadRequestObjectResult>(await c.RegistrarHorasExtra(new AsistenciaController.HoraExtraDto { ExpedienteId = 3 }));
        var r = Assert.IsType<ObjectResult>(await c.RegistrarHorasExtra(
            new AsistenciaController.HoraExtraDto { ExpedienteId = 3, Fecha = new DateTime(2026, 12, 1), Autorizar = true, Minutos = 60 }));
        Assert.Equal(502, r.StatusCode);
    }
}
