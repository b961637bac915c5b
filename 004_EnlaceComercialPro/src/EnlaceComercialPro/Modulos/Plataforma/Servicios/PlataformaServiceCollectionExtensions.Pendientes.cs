/*
 * The lines of AddPlataformaNucleo whose classes exist nowhere (see the README): five core
 * background tasks whose job no file shows. This piece stays on the exclusion list until they do;
 * then its lines go back into AddPlataformaNucleo and the piece is deleted.
 */
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class PlataformaServiceCollectionExtensions
{
    static partial void AgregarPendientes(IServiceCollection services)
    {
        services.AddHostedService<TareaFondoNucleoA>();
        services.AddHostedService<TareaFondoNucleoB>();
        services.AddHostedService<TareaFondoNucleoC>();
        services.AddHostedService<TareaFondoNucleoD>();
        services.AddHostedService<TareaFondoNucleoE>();
    }
}
