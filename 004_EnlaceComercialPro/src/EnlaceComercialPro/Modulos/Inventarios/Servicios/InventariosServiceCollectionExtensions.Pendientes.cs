/*
 * The line of AddInventariosModule whose class does not compile yet (CatalogoProductosServicio:
 * see the README). This piece stays on the exclusion list until it does; then its line goes back
 * into AddInventariosModule and the piece is deleted.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static partial class InventariosServiceCollectionExtensions
{
    static partial void AgregarInventarioYCatalogo(IServiceCollection services)
    {
        services.AddScoped<CatalogoProductosServicio>();
    }
}
