using System.Text.Json;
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
    private static CatalogosController Controlador(IServiceProvider sp) => new(
        sp.GetRequiredService<Microsoft.Extensions.Configuration.IConfiguration>(), null!, null!, null!)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { RequestServices = sp } }
    };

    private static string? ControladorDe(string metodo, string ruta) => PortalHost.Instancia.Fabrica.Services
        .GetServices<EndpointDataSource>().SelectMany(d => d.Endpoints).OfType<RouteEndpoint>()
        .Where(e => string.Equals(e.RoutePattern.RawText?.Trim('/'), ruta, StringComparison.OrdinalIgnoreCase)
                    && (e.Metadata.GetMetadata<IHttpMethodMetadata>()?.HttpMethods.Contains(metodo) ?? false))
        .Select(e => e.Metadata.GetMetadata<ControllerActionDescriptor>()?.ControllerTypeInfo.Name)
        .SingleOrDefault();

    [Fact]
    public void ClientesEmpresasYFacturarCotizacionLosSirveCatalogos_YLoRepetidoSusMódulos()
    {
        Assert.Equal("CatalogosController", ControladorDe("GET", "api/EnlaceComercialPro/clientes-sdk/lista"));
        Assert.Equal("EmpresasPropiasController", ControladorDe("POST", "api/EnlaceComercialPro/empresas-sdk/guardar"));
        Assert.Equal("CatalogosController", ControladorDe("POST", "api/EnlaceComercialPro/crm/cotizacion/{idCotizacion}/facturar"));
        Assert.Equal("CatalogosInventariosController", ControladorDe("POST", "api/EnlaceComercialPro/tipos-cliente/guardar"));
        Assert.Equal("ProveedoresSdkController", ControladorDe("GET", "api/EnlaceComercialPro/proveedores-sdk/lista"));
    }

    [Fact]
    public void LaValidacionDeRfcDelCatalogoDeClientesNoGuardaNada()
    {
        var ok = Assert.IsType<OkObjectResult>(Controlador(PortalHost.Instancia.Fabrica.Services)
            .ValidarRfc(new CatalogosController.ValidarRfcRequest { Rfc = "abc-010101-9a3" }));
        var json = JsonSerializer.Serialize(ok.Value);

        Assert.Contains("\"esValido\":true", json);
        Assert.Contains("\"tipoPersona\":\"Persona Moral\"", json);
    }

    [Fact]
    public async Task UnClienteConRfcInvalidoOSinIdSeRechazaAntesDelPuente()
    {
        var c = Controlador(PortalHost.Instancia.Fabrica.Services);
        var malo = JsonDocument.Parse("""{"rfc":"ABC0101019A4","OfficialName":"ACME"}""").RootElement;

        var r = Assert.IsType<BadRequestObjectResult>(await c.GuardarClienteSDK(malo));
        Assert.Contains("homoclave", JsonSerializer.Serialize(r.Value));
        Assert.IsType<BadRequestObjectResult>(await c.BloquearCliente(new CatalogosController.BloqueoClienteRequest()));
        Assert.IsType<BadRequestObjectResult>(await c.DesbloquearCliente(null!));
    }

    [Fact]
    public void LasPaginasDeClientesYEmpresasSeEncuentran()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var c = Controlador(scope.ServiceProvider);
        var motor = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>();

        foreach (var v in new[] { Assert.IsType<ViewResult>(c.ClientesSDK()), Assert.IsType<ViewResult>(c.EmpresasSDK()) })
            Assert.True(motor.GetView(null, v.ViewName!, isMainPage: true).Success, v.ViewName);
    }
}
