/*
 * Registers the accounting module: two hosted services that run SAT and IMSS compliance-opinion
 * checks in the background, and an accounting-company service created once per request scope.
 */
using EnlaceComercialPro.Services.Contabilidad;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using Microsoft.Extensions.DependencyInjection;

namespace SynoBex.Modulos.Contabilidad;

/// <summary>Registro del módulo Contabilidad: servicios en segundo plano de opinión de cumplimiento
/// SAT e IMSS y el servicio de empresa de contabilidad por solicitud.</summary>
public static class ContabilidadServiceCollectionExtensions
{
    public static IServiceCollection AddContabilidadModule(this IServiceCollection services)
    {
        services.AddHostedService<OpinionSatAutoService>();
        services.AddHostedService<OpinionImssAutoService>();
        services.AddScoped<IContabilidadEmpresaService, ContabilidadEmpresaService>();
        return services;
    }
}
