/*
 * Tests IMSS movement capture and expediente saving from the mobile app, reusing SinBase from
 * MovimientosImssTests. A movement with a null body or unsupported type must be rejected before
 * the database is opened. A valid type reaches the database and fails with 500. The mobile save
 * must go through the web Guardar and wrap its rejection in an ok/mensaje envelope.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using SynoBex.Modulos.Personal.Controllers;
using static EnlaceComercialPro.Tests.Personal.MovimientosImssTests;

namespace EnlaceComercialPro.Tests.Personal;

public class MovimientosImssCapturaTests
{
    /// <summary>
    /// Besides the role claim, the request gets a service provider with the connection accessor, an
    /// empty configuration and a null logger for any ILogger&lt;T&gt;, so services resolved from
    /// the request can be built.
    /// </summary>
    private static DefaultHttpContext Contexto(string rol) => new()
    {
        User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(EnlaceComercialPro.Services.ClaimTypes.Role, rol) }, "test")),
        RequestServices = new ServiceCollection()
            .AddSingleton<IPersonalConnectionAccessor, SinBase>()
            .AddSingleton<IConfiguration>(new ConfigurationBuilder().Build())
            .AddSingleton(typeof(ILogger<>), typeof(NullLogger<>))
            .BuildServiceProvider()
    };

    [Fact]
    public async Task Capturar_un_movimiento_rechaza_un_tipo_no_admitido_antes_de_abrir_la_base()
    {
        var c = new MovimientosImssController(new SinBase(), null!, NullLogger<MovimientosImssController>.Instance)
        { ControllerContext = new ControllerContext { HttpContext = Contexto("ADMINISTRADOR") } };

        Assert.IsType<BadRequestObjectResult>(await c.Guardar(null));
        Assert.IsType<BadRequestObjectResult>(await c.Guardar(new MovimientosImssController.MovimientoDto { TipoMovimiento = "ZZ" }));
        // "Alta" passes validation, so the call reaches the database step and comes back as 500.
        var sinBase = Assert.IsType<ObjectResult>(await c.Guardar(new MovimientosImssController.MovimientoDto { TipoMovimiento = "Alta" }));
        Assert.Equal(500, sinBase.StatusCode);
    }

    [Fact]
    public async Task La_app_guarda_el_expediente_por_el_Guardar_web_y_devuelve_su_rechazo_en_el_sobre_movil()
    {
        var c = new MovilPersonalController(null!, new ConfigurationBuilder().Build(), NullLogger<MovilPersonalController>.Instance)
        { ControllerContext = new ControllerContext { HttpContext = Contexto("Nomina") } };

        var r = Assert.IsType<ObjectResult>(await c.Guardar(new ExpedienteDto { Curp = "abc" }));

        Assert.Equal(400, r.StatusCode);
        var v = r.Value!;
        // The envelope keeps the 400 status and carries ok = false, plus the same missing-name
        // message the web Guardar gives.
        Assert.Equal(false, v.GetType().GetProperty("ok")!.GetValue(v));
        Assert.Contains("Indica el nombre del trabajador.", (string)v.GetType().GetProperty("mensaje")!.GetValue(v)!);
    }
}
