/*
 * Wiring checks run against the shared test host. The first test lists every controller MVC
 * discovered and creates each one in a request scope, so an unresolved constructor dependency
 * fails here rather than at request time. It then compares all route endpoints for clashing paths.
 * The second test gathers every policy name that an authorize attribute on any endpoint names, and
 * asks the policy provider for each one.
 */
using Microsoft.AspNetCore.Authorization;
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
        // ActivatorUtilities throws when a constructor parameter cannot be resolved, which is what
        // turns this loop into a registration check.
        foreach (var controlador in feature.Controllers)
            Assert.NotNull(ActivatorUtilities.CreateInstance(scope.ServiceProvider, controlador.AsType()));

        // Razor Pages carry no HTTP method metadata: a page answers every method, so it clashes with any action on its path.
        var repetidas = servicios.GetServices<EndpointDataSource>()
            .SelectMany(d => d.Endpoints).OfType<RouteEndpoint>()
            .Select(e => (Ruta: $"/{e.RoutePattern.RawText?.Trim('/').ToLowerInvariant()}", e.DisplayName,
                Metodos: e.Metadata.GetMetadata<IHttpMethodMetadata>()?.HttpMethods ?? Array.Empty<string>()))
            .GroupBy(r => r.Ruta)
            .SelectMany(g => g.SelectMany((a, i) => g.Skip(i + 1)
                .Where(b => a.Metodos.Count == 0 || b.Metodos.Count == 0 || a.Metodos.Intersect(b.Metodos).Any())
                .Select(b => $"{g.Key}: {a.DisplayName} | {b.DisplayName}")))
            .ToList();
        // Paths were trimmed of slashes and lowercased, so "/Ventas/" and "ventas" count as one
        // route. Each pair in a group is compared once, against later items only. An endpoint with
        // no method metadata gets an empty list, which counts as clashing with anything on its
        // path. The message lists every clash as the path and both display names.
        Assert.True(repetidas.Count == 0, string.Join(Environment.NewLine, repetidas));
    }

    [Fact]
    public async Task CadaPoliticaQueNombraUnaRuta_EstaRegistrada()
    {
        var servicios = PortalHost.Instancia.Fabrica.Services;
        var proveedor = servicios.GetRequiredService<IAuthorizationPolicyProvider>();
        var nombres = servicios.GetServices<EndpointDataSource>().SelectMany(d => d.Endpoints)
            .SelectMany(e => e.Metadata.OfType<IAuthorizeData>()).Select(a => a.Policy).OfType<string>().Distinct();

        // Names the provider returns null for are collected, so the message lists every
        // unregistered policy at once.
        var faltan = new List<string>();
        foreach (var nombre in nombres)
            if (await proveedor.GetPolicyAsync(nombre) == null) faltan.Add(nombre);

        Assert.True(faltan.Count == 0, string.Join(", ", faltan));
    }
}
