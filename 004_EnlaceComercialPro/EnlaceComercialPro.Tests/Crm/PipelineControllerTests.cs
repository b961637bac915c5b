/*
 * Tests the lead pipeline controller and its scoring queue using recorder fakes. Each recorder
 * logs the calls it receives, by method name and arguments, and returns the values preset in its
 * Respuestas map under that method name. The controller tests build a PipelineController whose
 * user comes from the given claims. They then check both the action result and which repository
 * calls were or were not made. The queue tests use a real LeadScoringRecalculoCola, and the
 * nightly-service test reaches its private batch method by reflection.
 */
using System.Reflection;
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The lead pipeline — who sees a lead, the scoring-rule editor and the background recalculation.</summary>
public class PipelineControllerTests
{
    /// <summary>
    /// Only the repository's recorder is returned. The other seven dependencies are bare fakes, so
    /// a test that needs their call logs must build its own controller.
    /// </summary>
    private static (PipelineController Ctl, Grabadora Repo) Controlador(params Claim[] claims)
    {
        var (repo, g) = Grabadora.Crear<IPipelineRepository>();
        var ctl = new PipelineController(repo, Grabadora.Crear<ILeadScoringService>().Falso, Grabadora.Crear<ILeadRoutingService>().Falso,
            Grabadora.Crear<IForecastService>().Falso, Grabadora.Crear<IPipelineAvanzadoService>().Falso, Grabadora.Crear<IAutomationEngineService>().Falso,
            Grabadora.Crear<INotificacionesService>().Falso, Grabadora.Crear<IVinculacionClienteService>().Falso)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) } }
        };
        return (ctl, g);
    }

    private static readonly Claim Ana = new(ClaimTypes.Name, "ana");
    private static readonly Claim Gerente = new(ClaimTypes.Role, CrmRoles.Manager);

    [Fact]
    public async Task Detalle_DeUnLeadAjeno_EsNoEncontrado_YElDuenoPasaAlRepositorio()
    {
        // Both controllers run as the same user, and only the owner preset for DuenoDeAsync
        // differs, so the owner check alone decides the result. The upper-case owner still reaches
        // GetAsync, which shows the comparison ignores case.
        var (ajeno, gAjeno) = Controlador(Ana);
        gAjeno.Respuestas["DuenoDeAsync"] = "luis";
        var (dueno, gDueno) = Controlador(Ana);
        gDueno.Respuestas["DuenoDeAsync"] = "ANA";

        Assert.IsType<NotFoundResult>(await ajeno.Detalle(9));
        Assert.DoesNotContain(gAjeno.Llamadas, l => l.Metodo == "GetAsync");
        await dueno.Detalle(9);
        Assert.Contains(gDueno.Llamadas, l => l.Metodo == "GetAsync");
    }

    [Fact]
    public async Task ReglasDeScoring_SoloElSupervisor_YSeValidanAntesDeGuardar()
    {
        var db = Grabadora.Crear<ICrmDbContext>();
        // Rule 1 is valid. Rule 2 has 150 points and a mixed-case type, so one call shows both the
        // range error and the case normalisation.
        var reglas = new PipelineController.ScoringGuardarReq { Reglas = new List<ScoringReglaEdit>
        {
            new() { Nombre = "Monto", Tipo = LeadScoringService.MONTO_MIN, Parametro = "1500.50", Puntos = 10 },
            new() { Nombre = "Origen", Tipo = "orIgen_lead", Parametro = "Facebook, Google", Puntos = 150 },
        } };

        // Without the manager role the save is refused outright. With the role, validation runs
        // and the same request fails on rule 2.
        Assert.IsType<ForbidResult>(await Controlador(Ana).Ctl.GuardarReglasScoring(reglas, db.Falso));
        var r = Assert.IsType<BadRequestObjectResult>(await Controlador(Ana, Gerente).Ctl.GuardarReglasScoring(reglas, db.Falso));
        Assert.Contains("Regla 2: Los puntos deben estar entre -100 y 100.", r.Value!.ToString());
        // Validation upper-cases each rule's Tipo in place even when the save is rejected. The
        // empty call log on the context shows nothing was written.
        Assert.Equal("ORIGEN_LEAD", reglas.Reglas[1].Tipo);
        Assert.Empty(db.Registro.Llamadas);
    }

    [Fact]
    public void RecalculoEnSegundoPlano_SeEncolaUnaVezPorEmpresa()
    {
        var cola = new LeadScoringRecalculoCola();
        var (gerente, _) = Controlador(Ana, Gerente);

        // Both calls queue the same company. While the first request is still pending, the second
        // one reports encolado = False instead of adding a duplicate.
        var primero = Assert.IsType<JsonResult>(gerente.RecalcularScoringSegundoPlano(cola));
        var segundo = Assert.IsType<JsonResult>(gerente.RecalcularScoringSegundoPlano(cola));

        Assert.Contains("encolado = True", primero.Value!.ToString());
        Assert.Contains("encolado = False", segundo.Value!.ToString());
        Assert.IsType<ForbidResult>(Controlador(Ana).Ctl.RecalcularScoringSegundoPlano(cola));
    }

    [Fact]
    public void RecalculoEnSegundoPlano_ColaLlena_RechazaSinDejarLaEmpresaPendiente()
    {
        var cola = new LeadScoringRecalculoCola();
        // Queues 1024 distinct companies, all accepted, so the next one meets a full queue.
        for (int i = 0; i < 1024; i++) Assert.True(cola.Encolar("E" + i));

        Assert.False(cola.Encolar("ACME"));
        // A rejected company must not stay marked as in progress. Per the previous test, a pending
        // mark would make every later request for that company report as not queued.
        Assert.False(cola.EnCurso("ACME"));
    }

    [Fact]
    public async Task RecalculoBajoDemanda_DeUnaEmpresa_PasaLaEmpresaAlServicioDeScoring()
    {
        var (scoring, g) = Grabadora.Crear<ILeadScoringService>();
        // The nightly service resolves ILeadScoringService from a new scope, so the fake is
        // registered as scoped and only the scope factory is passed in.
        var scopes = new ServiceCollection().AddScoped(_ => scoring).BuildServiceProvider().GetRequiredService<IServiceScopeFactory>();
        var svc = new LeadScoringNightlyService(NullLogger<LeadScoringNightlyService>.Instance, scopes, new LeadScoringRecalculoCola());
        // RecalcularLoteAsync is private and is found by name. Renaming it or changing its
        // parameters makes the lookup or the invoke fail.
        var lote = typeof(LeadScoringNightlyService).GetMethod("RecalcularLoteAsync", BindingFlags.Instance | BindingFlags.NonPublic)!;

        await (Task<int>)lote.Invoke(svc, new object?[] { "ACME", CancellationToken.None })!;

        Assert.Contains("ACME", Assert.Single(g.Llamadas, l => l.Metodo == "RecalcularAbiertosAsync").Args);
    }
}
