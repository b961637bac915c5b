/*
 * Registers the inventory module's services and repositories with scoped lifetime, so each request
 * scope gets one instance shared by its consumers. It returns the same collection so calls can be
 * chained.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Repositories;
using SynoBex.Modulos.Inventarios.Datos;
using SynoBex.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class InventariosServiceCollectionExtensions
{
    public static IServiceCollection AddInventariosModule(this IServiceCollection services)
    {
        services.AddScoped<ProductosAyudasServicio>();
        services.AddScoped<CatalogoProductosServicio>();
        services.AddScoped<KardexReportesServicio>();
        services.AddScoped<ICatalogRepository, CatalogRepository>();
        services.AddScoped<IInventoryRepository, InventoryRepository>();
        services.AddScoped<IInventoryService, InventoryService>();
        return services;
    }
}
