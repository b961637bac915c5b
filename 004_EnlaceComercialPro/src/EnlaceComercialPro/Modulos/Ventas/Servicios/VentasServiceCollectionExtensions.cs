/*
 * Registers the sales module's services for dependency injection, most of them scoped to each
 * request.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static partial class VentasServiceCollectionExtensions
{
    public static IServiceCollection AddVentasModule(this IServiceCollection services)
    {
        services.AddScoped<IPlantaService, PlantaService>();
        services.AddScoped<Modulos.Ventas.Servicios.IPedidosService, PedidosService>();
        services.AddScoped<EnlaceComercialPro.Services.IValroVanScraperService, EnlaceComercialPro.Services.ValroVanScraperService>();
        services.AddScoped<ResumenFiscalServicio>();
        services.AddScoped<MovilVendedorServicio>();
        services.AddScoped<IBuzonOCService, BuzonOCService>();
        // The hosted service resolves this same singleton, so the background host and any code
        // that injects the monitor share one instance.
        services.AddSingleton<BuzonOCCorreoMonitor>();
        services.AddHostedService(sp => sp.GetRequiredService<BuzonOCCorreoMonitor>());
        return services;
    }
}
