/*
 * Registers NominaRepository, ReciboNominaPdfService, PrestacionesService, CfdiNominaXmlBuilder
 * and SaciTimbradoClient as scoped services, so each request scope gets its own instance, and runs
 * NominaRecibosSatMonitor as a background hosted service for the app's lifetime.
 */
using SynoBex.Modulos.Nomina.Servicios;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// Registro DI del módulo de nómina. Centraliza los servicios que
/// se inyectan en <c>Nomina/PeriodosController</c> y otros endpoints.
/// Uso en <c>Program.cs</c>: <c>builder.Services.AddNominaModule();</c>
/// </summary>
public static class NominaServiceCollectionExtensions
{
    public static IServiceCollection AddNominaModule(this IServiceCollection services)
    {
        services.AddScoped<NominaRepository>();
        services.AddScoped<ReciboNominaPdfService>();
        services.AddScoped<PrestacionesService>();
        services.AddScoped<CfdiNominaXmlBuilder>();
        services.AddScoped<SaciTimbradoClient>();
        // Monitor periódico de estado en el SAT.
        services.AddHostedService<NominaRecibosSatMonitor>();

        // Returns the same collection so further registrations can be chained.
        return services;
    }
}
