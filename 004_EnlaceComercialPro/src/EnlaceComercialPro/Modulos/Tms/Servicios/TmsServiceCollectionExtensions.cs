/*
 * Registers the freight-transport services with scoped lifetime, so each scope gets one instance
 * of each. Every service except MovilChoferGastoServicio is resolved through its interface.
 */
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>Registro de servicios del modulo TMS (logistica) en el contenedor de DI.</summary>
public static class TmsServiceCollectionExtensions
{
    public static IServiceCollection AddTmsModule(this IServiceCollection services)
    {
        services.AddScoped<ITmsService, TmsService>();
        services.AddScoped<ICotizadorFletesService, CotizadorFletesService>();
        services.AddScoped<ITmsChoferGastoService, TmsChoferGastoService>();
        services.AddScoped<ITmsConciliacionService, TmsConciliacionService>();
        services.AddScoped<ITmsFlotillaService, TmsFlotillaService>();
        services.AddScoped<ITmsAdjuntoService, TmsAdjuntoService>();
        services.AddScoped<ITmsLiquidacionService, TmsLiquidacionService>();
        services.AddScoped<ITmsChoferMovilService, TmsChoferMovilService>();
        // It has no interface, so consumers must request this concrete type.
        services.AddScoped<MovilChoferGastoServicio>();
        // Returning the same collection allows chained registration calls.
        return services;
    }
}
