/*
 * Checks the quotes controller. A user without the see-all permission only gets quotes looked up
 * under their own name, a save without a prospect or without lines is refused before the
 * repository, and approval needs a permission. Controlador returns the recorders of the repository
 * and the advanced service, so each test can inspect the arguments or confirm no call was made.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using ICompanyContext = EnlaceComercialPro.Services.ICompanyContext;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The quotes' back office — owner scope, save rules and the approval permission.</summary>
public class CotizacionesControllerTests
{
    private static (CotizacionesController Ctl, Grabadora Repo, Grabadora Avanzado) Controlador(params Claim[] claims)
    {
        var (repo, gRepo) = Grabadora.Crear<ICotizacionesRepository>();
        var (avanzado, gAvanzado) = Grabadora.Crear<ICotizacionesAvanzadoService>();
        var ctl = new CotizacionesController(repo, avanzado, Grabadora.Crear<ICotizacionPdfService>().Falso, Grabadora.Crear<ICompanyContext>().Falso,
            Grabadora.Crear<IPipelineAvanzadoService>().Falso, Grabadora.Crear<ICrmDbContext>().Falso, NullLogger<CotizacionesController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) } }
        };
        return (ctl, gRepo, gAvanzado);
    }

    [Fact]
    public async Task Detalle_UnAgenteSoloVeLasSuyas_ConPermisoVeTodas()
    {
        var (agente, gAgente, _) = Controlador(new Claim(System.Security.Claims.ClaimTypes.Name, "ana"));
        var (todas, gTodas, _) = Controlador(new Claim(System.Security.Claims.ClaimTypes.Name, "eva"), new Claim(EnlaceComercialPro.Services.ClaimTypes.Permissions, "CRM.Cotizaciones_VerTodas"));

        // Both lookups come back empty and give NotFound. What differs is the owner argument: the
        // user's name for the agent, and null for the see-all permission.
        Assert.IsType<NotFoundResult>(await agente.Detalle(7));
        Assert.IsType<NotFoundResult>(await todas.Detalle(7));
        Assert.Equal("ana", gAgente.Llamadas.Single().Args[1]);
        Assert.Null(gTodas.Llamadas.Single().Args[1]);
    }

    [Fact]
    public async Task Guardar_SinProspectoOSinPartidas_NoTocaLaBase()
    {
        var (ctl, repo, _) = Controlador(new Claim(System.Security.Claims.ClaimTypes.Name, "ana"));

        // IdProspecto 0 with one line, and a prospect with no lines, are both refused.
        Assert.IsType<BadRequestObjectResult>(await ctl.Guardar(new CotizacionReq { IdProspecto = 0, Partidas = { new CotizacionPartidaReq() } }));
        Assert.IsType<BadRequestObjectResult>(await ctl.Guardar(new CotizacionReq { IdProspecto = 5 }));
        Assert.Empty(repo.Llamadas);
    }

    [Fact]
    public async Task Aprobar_SinPermisoDeAprobacion_Prohibido()
    {
        var (ctl, _, avanzado) = Controlador(new Claim(System.Security.Claims.ClaimTypes.Name, "ana"));

        // The principal has only a name, so approval is forbidden and the advanced service is
        // never called.
        Assert.IsType<ForbidResult>(await ctl.Aprobar(3, new AprobarCotizacionReq()));
        Assert.Empty(avanzado.Llamadas);
    }

    /// <summary>
    /// Values above 1 are read as percentages and divided by 100, a fraction such as 0.15 is kept,
    /// and the result stays within 0 to 1: 15 → 0.15, 150 → 1, −3 → 0.
    /// </summary>
    [Theory]
    [InlineData(15, 0.15)]
    [InlineData(0.15, 0.15)]
    [InlineData(150, 1)]
    [InlineData(-3, 0)]
    public void FraccionDescuento_PorcentajeOFraccion(decimal entrada, decimal esperado)
        => Assert.Equal(esperado, CotizacionesController.FraccionDescuento(entrada));
}
