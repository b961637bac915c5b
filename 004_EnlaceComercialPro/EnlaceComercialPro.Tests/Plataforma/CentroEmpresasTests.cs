/*
 * Checks that the company centre controller refuses unknown actions and invalid database names
 * before any database work. Nomina and Contabilidad answer NotFound for actions they do not know.
 * NominaMantenimiento keeps maintenance state in static members, so the test starts maintenance
 * for an invalid name and confirms the end request is refused with 400 and leaves maintenance
 * active. It then ends that maintenance directly so nothing leaks into other tests.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The company centre: what it refuses before it touches a database.</summary>
public class CentroEmpresasTests
{
    [Fact]
    public async Task Rechaza_acciones_y_bases_que_no_conoce()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var c = ActivatorUtilities.CreateInstance<CentroEmpresasController>(scope.ServiceProvider);
        c.ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { RequestServices = scope.ServiceProvider } };

        Assert.IsType<NotFoundResult>(await c.Nomina("borrar", new BdDto { Db = "EMP01" }));
        Assert.IsType<NotFoundResult>(await c.Contabilidad("ya-lista", new BdDto { Db = "EMP01" }));

        NominaMantenimiento.Iniciar("EMP;DROP", 5, "ana");
        var r = Assert.IsType<ObjectResult>(await c.TerminarMantenimientoNomina(new BdDto { Db = "EMP;DROP" }));
        Assert.Equal(400, r.StatusCode);
        Assert.Equal("Base inválida.", JsonSerializer.SerializeToElement(r.Value).GetProperty("mensaje").GetString());
        Assert.True(NominaMantenimiento.Activo("EMP;DROP"));
        NominaMantenimiento.Terminar("EMP;DROP");
    }
}
