/*
 * Checks which controller serves each catalog and customer route, and whether the customer and
 * company pages can be found, using the shared PortalHost application factory. ControladorDe
 * searches every registered endpoint source for a route pattern and HTTP verb and returns the name
 * of the controller type behind it. The first test uses it to fix which controller owns each
 * route, including quote invoicing on CatalogosController. The second test builds a
 * CatalogosController inside a DI scope and asks the Razor engine to find the views that
 * ClientesSDK and EmpresasSDK return.
 */
using EnlaceComercialPro.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Ventas;

public class CatalogosClientesTests
{
    /// <summary>
    /// Only the configuration is resolved and the other three constructor arguments are null, so
    /// only actions that never use them can run here. RequestServices is set to the given provider,
    /// so anything resolved through HttpContext comes from the test's scope.
    /// </summary>
    private static CatalogosController Controlador(IServiceProvider sp) => new(
        sp.GetRequiredService<Microsoft.Extensions.Configuration.IConfiguration>(), null!, null!, null!)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { RequestServices = sp } }
    };

    /// <summary>
    /// Slashes at either end of the raw pattern are trimmed and case is ignored, so "/api/x/"
    /// matches "api/x". SingleOrDefault gives null when nothing matches and throws when two
    /// endpoints claim the same verb and pattern, so a duplicated route fails the test.
    /// </summary>
    private static string? ControladorDe(string metodo, string ruta) => PortalHost.Instancia.Fabrica.Services
        .GetServices<EndpointDataSource>().SelectMany(d => d.Endpoints).OfType<RouteEndpoint>()
        .Where(e => string.Equals(e.RoutePattern.RawText?.Trim('/'), ruta, StringComparison.OrdinalIgnoreCase)
                    && (e.Metadata.GetMetadata<IHttpMethodMetadata>()?.HttpMethods.Contains(metodo) ?? false))
        .Select(e => e.Metadata.GetMetadata<ControllerActionDescriptor>()?.ControllerTypeInfo.Name)
        .SingleOrDefault();

    [Fact]
    public void FacturarCotizacionLoSirveCatalogos_YLoRepetidoSusMódulos()
    {
        Assert.Equal("ClientesSdkController", ControladorDe("GET", "api/EnlaceComercialPro/clientes-sdk/lista"));
        Assert.Equal("EmpresasPropiasController", ControladorDe("POST", "api/EnlaceComercialPro/empresas-sdk/guardar"));
        Assert.Equal("CatalogosController", ControladorDe("POST", "api/EnlaceComercialPro/crm/cotizacion/{idCotizacion}/facturar"));
        Assert.Equal("CatalogosInventariosController", ControladorDe("POST", "api/EnlaceComercialPro/tipos-cliente/guardar"));
        Assert.Equal("ProveedoresSdkController", ControladorDe("GET", "api/EnlaceComercialPro/proveedores-sdk/lista"));
    }

    [Fact]
    public void LasPaginasDeClientesYEmpresasSeEncuentran()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var c = Controlador(scope.ServiceProvider);
        var motor = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>();

        // A null executing path makes GetView resolve the name as a main page, and the view name
        // is passed as the failure message so a missing view reports itself.
        foreach (var v in new[] { Assert.IsType<ViewResult>(c.ClientesSDK()), Assert.IsType<ViewResult>(c.EmpresasSDK()) })
            Assert.True(motor.GetView(null, v.ViewName!, isMainPage: true).Success, v.ViewName);
    }
}
