/*
 * Registers the billing module in dependency injection: the repository and two services as scoped,
 * and the SAT cancellation monitor as a singleton that also runs as a hosted service.
 */
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Registro de servicios del módulo de facturación en el DI de EnlaceComercialPro.
/// </summary>
public static class FacturacionServiceCollectionExtensions
{
    public static IServiceCollection AddFacturacionModule(this IServiceCollection services)
    {
        services.AddScoped<ReportesComercialServicio>();
        services.AddScoped<IFiscalRepository, FiscalRepository>();
        services.AddScoped<AutofacturacionServicio>();
        services.AddSingleton<EnlaceComercialPro.Services.Fiscal.CancelacionSatMonitor>();
        // Resolving the singleton makes the hosted service the same instance that injection hands
        // to other classes.
        services.AddHostedService(sp => sp.GetRequiredService<EnlaceComercialPro.Services.Fiscal.CancelacionSatMonitor>());
        return services;
    }
}
