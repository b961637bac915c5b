using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>
/// The MisJustificantes piece: the app employee's own justification (POST mis-justificantes, carried
/// from the left-out AsistenciaController.41.cs). Its refusals come before the database; with a valid
/// type the pending cap is read and an unreachable database answers 503.
/// </summary>
public class MisJustificantesTests
{
    [Fact]
    public async Task Mis_justificantes_solo_de_la_app_con_tipo_valido_y_503_sin_base()
    {
        var c = new AsistenciaController(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=2"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };
        Assert.Equal(403, Assert.IsType<ObjectResult>(await c.MisJustificantes("Incapacidad IMSS", DateTime.Today, DateTime.Today, null, null, null)).StatusCode);

        typeof(AsistenciaController).GetField("_empleadoApp", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!.SetValue(c, 7);
        Assert.IsType<BadRequestObjectResult>(await c.MisJustificantes("Administrativo", DateTime.Today, DateTime.Today, null, null, null));
        Assert.Equal(503, Assert.IsType<ObjectResult>(await c.MisJustificantes(" incapacidad imss ", DateTime.Today, DateTime.Today, null, null, null)).StatusCode);
    }
}
