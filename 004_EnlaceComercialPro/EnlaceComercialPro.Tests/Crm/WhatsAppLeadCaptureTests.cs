/*
 * Tests WhatsApp lead capture with recorders for the repository, duplicate check, routing and
 * notifications. For a new number, the lead is saved, its saved id is returned and the advisor
 * chosen by routing is notified. A blank or already-known number creates nothing.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>An unknown WhatsApp number becomes a lead, routed and announced to its advisor.</summary>
public class WhatsAppLeadCaptureTests
{
    /// <summary>
    /// All four recorders are returned so tests can preset answers by method name and read the call
    /// logs.
    /// </summary>
    private static (WhatsAppLeadCaptureService Svc, Grabadora Repo, Grabadora Dedup, Grabadora Routing, Grabadora Notif) Servicio()
    {
        var (repo, gRepo) = Grabadora.Crear<IPipelineRepository>();
        var (dedup, gDedup) = Grabadora.Crear<IProspectoDedupService>();
        var (routing, gRouting) = Grabadora.Crear<ILeadRoutingService>();
        var (notif, gNotif) = Grabadora.Crear<INotificacionesService>();
        var svc = new WhatsAppLeadCaptureService(Grabadora.Crear<ICrmDbContext>().Falso, repo, Grabadora.Crear<ILeadScoringService>().Falso,
            routing, Grabadora.Crear<IAutomationEngineService>().Falso, notif, dedup);
        return (svc, gRepo, gDedup, gRouting, gNotif);
    }

    [Fact]
    public async Task NumeroNuevo_SeGuardaComoProspecto_YSeAvisaAlAsesorAsignado()
    {
        var (svc, repo, _, routing, notif) = Servicio();
        repo.Respuestas["GuardarAsync"] = 77;
        routing.Respuestas["AsignarAutomaticamenteAsync"] = "ana";

        // The number has spaces around it and is 22 digits long.
        var id = await svc.CapturarSiEsNuevoAsync(" 5215512345678901234567 ", null, "Hola");

        Assert.Equal(77, id);
        var prospecto = (ProspectoReq)repo.Llamadas.Single(l => l.Metodo == "GuardarAsync").Args[0]!;
        // It is trimmed and cut to its first 20 characters, and the lead's name is built from that
        // same shortened number.
        Assert.Equal("52155123456789012345", prospecto.Telefono);
        Assert.Equal("Prospecto WhatsApp 52155123456789012345", prospecto.Nombre);
        Assert.Equal("ana", notif.Llamadas.Single(l => l.Metodo == "EnviarAsync").Args[0]);
    }

    [Fact]
    public async Task NumeroConocidoOVacio_NoCreaNada()
    {
        var (svc, repo, dedup, _, _) = Servicio();
        dedup.Respuestas["ResolverParaIngestaAsync"] = 12;

        // A blank number returns 0. A number that the dedup service resolves to an existing id
        // (12) also returns 0 rather than that id, and the repository is never called.
        Assert.Equal(0, await svc.CapturarSiEsNuevoAsync("  ", "Ana", "Hola"));
        Assert.Equal(0, await svc.CapturarSiEsNuevoAsync("5215500000000", "Ana", "Hola"));
        Assert.Empty(repo.Llamadas);
    }
}
