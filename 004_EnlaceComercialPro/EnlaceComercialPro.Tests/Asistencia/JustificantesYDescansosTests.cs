/*
 * Checks three things: the folder justifications are served from resolves to the one they are
 * saved under, the daily-schedule helper returns early when given no employees, and two controller
 * actions refuse bad dates or fail cleanly with no database.
 */
using System.Reflection;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

public class JustificantesYDescansosTests
{
    [Fact]
    public void Justificante_se_sirve_de_la_carpeta_donde_la_app_del_empleado_lo_guarda()
    {
        // An in-memory key sets the work folder that both roots are built from.
        var cfg = new ConfigurationBuilder()
            .AddInMemoryCollection(new Dictionary<string, string?> { ["config:carpeta_trabajo"] = "/srv/ecp" }).Build();
        // Saving side: the photo root for company "Demo", then "justificantes", then the file.
        var guardado = Path.GetFullPath(Path.Combine(AsistenciaCalculo.RaizFotos(cfg, "Demo"), "justificantes", "5.pdf"));

        // Serving side, with a forward-slash relative path; GetFullPath normalises separators on
        // both sides, so resolved paths are compared.
        var servido = Path.GetFullPath(Path.Combine(AsistenciaHelper.RaizJustificantes(cfg, "Demo"), "justificantes/5.pdf"));

        Assert.Equal(guardado, servido);
    }

    [Fact]
    public async Task Horarios_del_dia_sin_empleados_no_consultan_la_base()
    {
        // Found by name alone; a second overload with this name would make GetMethod throw
        // AmbiguousMatchException.
        var m = typeof(AsistenciaController).GetMethod("HorariosHoyAsync", BindingFlags.NonPublic | BindingFlags.Static)!;
        // The tuple element types must match the parameter exactly, or Invoke throws
        // ArgumentException.
        var vacio = Array.Empty<(int, int?, int?)>();

        // The first argument is null; with no employees the helper returns an empty dictionary
        // without using it.
        var r = await (Task<Dictionary<int, NomHora>>)m.Invoke(null, new object?[] { null, vacio, DateTime.Today })!;

        Assert.Empty(r);
    }

    [Fact]
    public async Task Resolver_un_justificante_sin_base_responde_500_con_su_mensaje()
    {
        var c = new AsistenciaController(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=1"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        { ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() } };

        // The 500 text names the justification being resolved.
        var r = Assert.IsType<ObjectResult>(await c.Resolver(7, new AsistenciaController.ResolverDto { Aprobar = true }));

        Assert.Equal(500, r.StatusCode);
        Assert.Contains("resolver el justificante", r.Value!.GetType().GetProperty("mensaje")!.GetValue(r.Value) as string);
    }

    [Fact]
    public async Task Cambio_de_descanso_pide_fecha_dentro_de_un_anio()
    {
        var c = new AsistenciaController(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=1"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        { ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() } };

        // A missing date and a date 400 days ahead, past one year, are both refused.
        var sinFecha = await c.CambioDescanso(5, new AsistenciaController.CambioDescansoDto());
        var lejana = await c.CambioDescanso(5, new AsistenciaController.CambioDescansoDto { Fecha = DateTime.Today.AddDays(400) });

        Assert.IsType<BadRequestObjectResult>(sinFecha);
        Assert.IsType<BadRequestObjectResult>(lejana);
    }
}
