/*
 * Registers the purchasing module's services for dependency injection. The module's data and rule
 * classes are static; the supplier save flow is the one service with state (bridge client, company).
 */
namespace EnlaceComercialPro.Modulos.Compras.Servicios;

public static class ComprasServiceCollectionExtensions
{
    public static IServiceCollection AddComprasModule(this IServiceCollection services)
    {
        services.AddScoped<ProveedoresSdkServicio>();
        services.AddScoped<IOrdenCompraPdfService, OrdenCompraPdfService>();
        return services;
    }
}
