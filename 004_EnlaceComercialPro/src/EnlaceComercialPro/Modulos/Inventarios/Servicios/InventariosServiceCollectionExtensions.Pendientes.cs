/*
 * The lines of AddInventariosModule whose classes do not compile yet (InventoryRepository,
 * InventoryService, CatalogoProductosServicio: see the README). This piece stays on the exclusion
 * list until they do; then its lines go back into AddInventariosModule and the piece is deleted.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using SynoBex.Modulos.Inventarios.Datos;
using SynoBex.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static partial class InventariosServiceCollectionExtensions
{
    static partial void AgregarInventarioYCatalogo(IServiceCollection services)
    {
        services.AddScoped<CatalogoProductosServicio>();
        services.AddScoped<IInventoryRepository, InventoryRepository>();
        services.AddScoped<IInventoryService, InventoryService>();
    }
}
