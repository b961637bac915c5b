/*
 * Registers the sales module's services for dependency injection, most of them scoped to each
 * request.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;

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
        AgregarPendientes(services);
        return services;
    }

    /// <summary>The registrations whose classes are not in the build yet (VentasServiceCollectionExtensions.Pendientes.cs).</summary>
    static partial void AgregarPendientes(IServiceCollection services);
}
