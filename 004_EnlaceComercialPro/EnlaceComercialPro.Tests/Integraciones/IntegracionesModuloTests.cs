/*
 * Registers the Integraciones module on a minimal container with configuration, logging and memory
 * cache. ValidateOnBuild and ValidateScopes make any registration that cannot be resolved, or that
 * breaks scope rules, fail while the container is built. A cookie set through one scope and read
 * back through another shows that ICotizadorCookieStore is one instance shared across scopes.
 */
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Integraciones;

public class IntegracionesModuloTests
{
    [Fact]
    public void AddIntegracionesModule_ResuelveSusServicios_ConUnaSolaCookieCompartida()
    {
        var services = new ServiceCollection()
            .AddSingleton<IConfiguration>(new ConfigurationBuilder().Build())
            .AddLogging()
            .AddMemoryCache();
        services.AddIntegracionesModule();
        using var sp = services.BuildServiceProvider(new ServiceProviderOptions { ValidateOnBuild = true, ValidateScopes = true });

        using var a = sp.CreateScope();
        using var b = sp.CreateScope();
        Assert.IsType<SibuacCliente>(a.ServiceProvider.GetRequiredService<ISibuacCliente>());
        Assert.IsType<BritevexMarketplaceLicenciaService>(a.ServiceProvider.GetRequiredService<IBritevexMarketplaceLicenciaService>());
        a.ServiceProvider.GetRequiredService<ICotizadorCookieStore>().SetCookie("sesion=1");
        Assert.Equal("sesion=1", b.ServiceProvider.GetRequiredService<ICotizadorCookieStore>().GetCookie());
    }
}
