using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc.ApplicationParts;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests;

public class ContenedorTests
{
    [Fact]
    public void CadaControlador_SeResuelve_YNingunaRutaSeSirveDosVeces()
    {
        var servicios = PortalHost.Instancia.Fabrica.Services;

        var partes = servicios.GetRequiredService<ApplicationPartManager>();
        var feature = new ControllerFeature();
        partes.PopulateFeature(feature);
        using var scope = servicios.CreateScope();
        foreach (var controlador in feature.Controllers)
            Assert.NotNull(ActivatorUtilities.CreateInstance(scope.ServiceProvider, controlador.AsType()));

        var repetidas = servicios.GetServices<EndpointDataSource>()
            .SelectMany(d => d.Endpoints).OfType<RouteEndpoint>()
            .SelectMany(e => (e.Metadata.GetMetadata<IHttpMethodMetadata>()?.HttpMethods ?? new[] { "*" })
                .Select(m => $"{m} /{e.RoutePattern.RawText?.Trim('/').ToLowerInvariant()}"))
            .GroupBy(r => r).Where(g => g.Count() > 1).Select(g => g.Key).ToList();
        Assert.Empty(repetidas);
    }
}
