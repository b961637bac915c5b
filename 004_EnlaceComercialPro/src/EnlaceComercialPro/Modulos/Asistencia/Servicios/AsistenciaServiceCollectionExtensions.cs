/*
 * Registers the attendance module. One scoped AsistenciaWhatsAppService is exposed under two
 * interfaces. A singleton relay client and RostroServicio are also added, along with four hosted
 * background jobs.
 */
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class AsistenciaServiceCollectionExtensions
{
    public static IServiceCollection AddAsistenciaModule(this IServiceCollection services)
    {
        services.AddScoped<AsistenciaWhatsAppService>();
        // Both interfaces resolve the concrete scoped registration, so within one scope
        // IAsistenciaWhatsApp and IAsistenciaAvisos share a single instance.
        services.AddScoped<IAsistenciaWhatsApp>(sp => sp.GetRequiredService<AsistenciaWhatsAppService>());
        services.AddScoped<IAsistenciaAvisos>(sp => sp.GetRequiredService<AsistenciaWhatsAppService>());

        services.AddSingleton<IWhatsAppRelay, WhatsAppRelayClient>();
        services.AddSingleton<AsistenciaWaRelayService>();
        // The hosted service resolves the singleton registered just above, so the running job and
        // any injected AsistenciaWaRelayService are the same object.
        services.AddHostedService(sp => sp.GetRequiredService<AsistenciaWaRelayService>());
        services.AddHostedService<AsistenciaRecordatorioService>();
        services.AddHostedService<AsistenciaVigilanciaService>();
        services.AddSingleton<RostroServicio>();
        services.AddHostedService<AsistenciaRostroService>();

        return services;
    }
}
