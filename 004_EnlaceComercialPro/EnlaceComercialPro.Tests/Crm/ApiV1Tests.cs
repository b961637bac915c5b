/*
 * Every dependency is a recording fake. The API key that the filter would have validated is placed
 * straight into HttpContext.Items, so the controller reads the scopes under test from there. The
 * dedup fake's canned answer decides whether the lead reaches the repository.
 */
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.Api;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Leads through the API v1 — the key's scope, and a lead already known is not inserted again.</summary>
public class ApiV1Tests
{
    /// <summary>
    /// Returns the controller with the recorders for the pipeline repository and the dedup service,
    /// the only fakes the tests inspect; the rest are placeholders.
    /// </summary>
    private static (ApiV1Controller Ctl, Grabadora Repo, Grabadora Dedup) Controlador(string scopes)
    {
        var (repo, gRepo) = Grabadora.Crear<IPipelineRepository>();
        var (dedup, gDedup) = Grabadora.Crear<IProspectoDedupService>();
        var http = new DefaultHttpContext();
        // Stands in for what ApiKeyAuthFilter stores after validating a key; only the scopes
        // string varies between tests.
        http.Items[ApiKeyAuthFilter.ItemKey] = new ApiKeyValidada { IdApiKey = 1, EmpresaId = "", Scopes = scopes };
        var ctl = new ApiV1Controller(repo, Grabadora.Crear<ILeadScoringService>().Falso, Grabadora.Crear<ILeadRoutingService>().Falso,
            Grabadora.Crear<IAutomationEngineService>().Falso, Grabadora.Crear<INotificacionesService>().Falso, dedup,
            Grabadora.Crear<ICrmDbContext>().Falso, Grabadora.Crear<IHelpDeskRepository>().Falso)
        { ControllerContext = new ControllerContext { HttpContext = http } };
        return (ctl, gRepo, gDedup);
    }

    private static readonly ApiV1Controller.LeadReq Lead = new() { Nombre = "Ana", Correo = "ana@x.mx", Mensaje = "Hola" };

    [Fact]
    public async Task SinScopeDeEscritura_403()
    {
        // A key with only a ticket scope is refused with 403, returned as a plain ObjectResult.
        var r = Assert.IsType<ObjectResult>(await Controlador("tickets:write").Ctl.CrearLead(Lead));

        Assert.Equal(403, r.StatusCode);
    }

    [Theory]
    [InlineData(70, true)]
    [InlineData(69, false)]
    public async Task LeadConocido_DesdeElUmbralNoSeInserta(int score, bool duplicado)
    {
        // The scope list has a space after the comma, so the scope parsing must still find
        // leads:write.
        var (ctl, repo, dedup) = Controlador("leads:read, leads:write");
        // One candidate, prospect 40, is returned at the given score. A score of 70 marks the lead
        // as a duplicate and skips GuardarAsync, while 69 saves it, so 70 is the inclusive
        // threshold.
        dedup.Respuestas["BuscarDuplicadosAsync"] = new List<DupCandidato> { new() { IdProspecto = 40, Score = score } };

        var r = Assert.IsType<OkObjectResult>(await ctl.CrearLead(Lead));

        Assert.Contains($"deduplicado = {duplicado}", r.Value!.ToString());
        Assert.Equal(!duplicado, repo.Llamadas.Any(l => l.Metodo == "GuardarAsync"));
    }
}
