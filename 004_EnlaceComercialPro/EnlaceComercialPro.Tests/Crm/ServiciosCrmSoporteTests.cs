/*
 * Checks the full portal host shared through PortalHost.Instancia in two ways. First, the services
 * Soporte needs must resolve to their Crm implementations. Second, each listed Crm route must be
 * mapped for its HTTP method.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The Crm services Soporte waits for, and the Crm routes of quotes, automations, dashboard and activities.</summary>
public class ServiciosCrmSoporteTests
{
    [Fact]
    public void LosServiciosDeSoporte_SeResuelvenConLaConfiguracionYElResolvedorDeEmpresaDelCrm()
    {
        // A scope is created so scoped services can be resolved, and it is disposed with the test.
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var sp = scope.ServiceProvider;

        Assert.IsType<CrmConfigService>(sp.GetRequiredService<ICrmConfigService>());
        Assert.IsType<EmpresaResolver>(sp.GetRequiredService<IEmpresaResolver>());
        Assert.IsType<CobroDirectoService>(sp.GetRequiredService<ICobroDirectoService>());
        Assert.IsType<TiempoService>(sp.GetRequiredService<ITiempoService>());
        Assert.IsType<PolizaPdfService>(sp.GetRequiredService<IPolizaPdfService>());
    }

    [Theory]
    [InlineData("GET", "cot/{hash}")]
    [InlineData("POST", "cot/{hash}/responder")]
    [InlineData("GET", "crm/automatizaciones/api/listar")]
    [InlineData("GET", "crm/dashboard/api/data")]
    [InlineData("GET", "crm/actividades/api/listar")]
    public void LasRutasDelCrm_SeSirven(string metodo, string ruta)
    {
        // Collects every route endpoint whose HTTP-method metadata includes the verb, then trims
        // slashes from its raw pattern and lower-cases it. The expected routes are therefore
        // written in lower case with no leading slash, while parameter names must still match.
        var rutas = PortalHost.Instancia.Fabrica.Services.GetServices<EndpointDataSource>()
            .SelectMany(d => d.Endpoints).OfType<RouteEndpoint>()
            .Where(e => e.Metadata.GetMetadata<IHttpMethodMetadata>()?.HttpMethods.Contains(metodo) == true)
            .Select(e => e.RoutePattern.RawText?.Trim('/').ToLowerInvariant());
        Assert.Contains(ruta, rutas);
    }
}
