/*
 * Checks four CRM pieces: global search ignoring short terms, the panorama's per-block failure
 * isolation and its day-window clamp, the manager-only parts of the reports controller, and that
 * the panorama and reports views resolve at the paths their controllers use. The services are
 * built with null! dependencies. Any assertion that passes therefore shows the path under test
 * either never touches them or contains the failure.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.Busqueda;
using EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Panorama;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.ViewEngines;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Global search, the panorama, contract expiry notices and the CRM reports.</summary>
public class BusquedaPanoramaReportesTests
{
    [Theory]
    [InlineData("")]
    [InlineData("a")]
    public async Task Busqueda_TerminoDeMenosDeDosLetras_NoConsultaNada(string q)
    {
        // A term under two characters returns an empty result before either dependency is used.
        var svc = new BusquedaGlobalService(null!, null!);

        Assert.Empty(await svc.BuscarAsync(q));
    }

    [Fact]
    public async Task Panorama_CadaBloqueFallaAislado_YLaVentanaFueraDeRangoEsDe30Dias()
    {
        var svc = new PanoramaCrmService(null!, null!, null!, null!, null!, null!, null!, NullLogger<PanoramaCrmService>.Instance);

        // A window of 400 days is out of range and falls back to 30. The Marketing block fails and
        // is reported as a notice, while PostVenta still reports as available.
        var d = await svc.GetPanoramaAsync(new PanoramaScope { EsGerencia = true, VeTodoPostVenta = true }, 400);

        Assert.Equal(30, d.Meta.Dias);
        Assert.Equal("gerencia", d.Meta.Scope);
        Assert.True(d.PostVenta.Disponible);
        Assert.False(d.Marketing.Disponible);
        Assert.Contains("No se pudieron cargar los datos de Campañas y Marketing.", d.Meta.Avisos);
    }

    [Fact]
    public async Task Reportes_LasTendenciasSonSoloDeGerencia()
    {
        var ctl = new ReportesCrmController(null!, null!)
        {
            ControllerContext = new ControllerContext
            {
                HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity([new Claim(ClaimTypes.Name, "ana")], "test")) }
            }
        };

        var r = Assert.IsType<JsonResult>(await ctl.TendenciaPipeline(30));
        // The JSON value's text form carries soloGerencia = True, and the snapshot action answers
        // 403 for the same non-manager user.
        Assert.Contains("soloGerencia = True", r.Value!.ToString());
        Assert.Equal(403, Assert.IsType<ObjectResult>(await ctl.SnapshotAhora()).StatusCode);
    }

    [Theory]
    [InlineData("~/Modulos/Crm/Views/PanoramaCrm/Index.cshtml")]
    [InlineData("~/Views/Crm/Reportes/Index.cshtml")]
    public void LasPaginasDePanoramaYReportes_EstanDondeLasPidenSusControladores(string vista)
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();

        Assert.True(scope.ServiceProvider.GetRequiredService<ICompositeViewEngine>().GetView(null, vista, isMainPage: true).Success);
    }
}
