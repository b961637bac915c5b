/*
 * Builds claim-based test users and attaches them to a controller's request context, together with
 * optional in-memory settings.
 */
using System.Security.Claims;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Marketing;

internal static class Usuarios
{
    /// <summary>
    /// The permissions arrive as a single comma-separated "permisos" claim; the non-empty
    /// authentication type makes the identity count as authenticated.
    /// </summary>
    public static ClaimsPrincipal Con(string rol, string permisos = "") => new(new ClaimsIdentity(new[]
    {
        new Claim(ClaimTypes.Name, "ana"),
        new Claim(ClaimTypes.Role, rol),
        new Claim("permisos", permisos),
    }, "prueba"));

    /// <summary>Puts the user and the given settings on the controller's request.</summary>
    public static T Preparar<T>(T c, ClaimsPrincipal user, Dictionary<string, string?>? ajustes = null) where T : Controller
    {
        // Each call builds its own provider holding only IConfiguration, so the controller can
        // read settings from the request services and nothing else is registered.
        var sp = new ServiceCollection()
            .AddSingleton<IConfiguration>(new ConfigurationBuilder().AddInMemoryCollection(ajustes ?? new()).Build())
            .BuildServiceProvider();
        c.ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = user, RequestServices = sp } };
        return c;
    }
}
