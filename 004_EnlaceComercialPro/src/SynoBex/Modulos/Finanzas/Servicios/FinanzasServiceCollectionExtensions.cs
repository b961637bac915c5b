/*
 * Registers the finance module's services in the container: the Contra Recibo format and mail
 * services and the payment-collection client and service, all scoped, plus one hosted monitor.
 */
using Microsoft.Extensions.DependencyInjection;
using SynoBex.Modulos.Finanzas.Servicios.MercadoPago;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

namespace SynoBex.Modulos.Finanzas.Servicios;

/// <summary>
/// Cableado del módulo Finanzas.
/// </summary>
public static class FinanzasServiceCollectionExtensions
{
    public static IServiceCollection AddFinanzasModule(this IServiceCollection services)
    {
        services.AddScoped<ContraReciboFormatoServicio>();
        services.AddScoped<IMercadoPagoClient, MercadoPagoClient>();
        services.AddScoped<IMpCobroService, MpCobroService>();
        // AddHostedService registers the monitor as a singleton that starts and stops with the
        // host.
        services.AddHostedService<MpRegistroCobroMonitor>();

        services.AddScoped<ContraReciboCorreoServicio>();
        services.AddSingleton<ApiExtractorService>();
        services.AddScoped<IContraReciboService, ContraReciboService>();

        return services;
    }
}
