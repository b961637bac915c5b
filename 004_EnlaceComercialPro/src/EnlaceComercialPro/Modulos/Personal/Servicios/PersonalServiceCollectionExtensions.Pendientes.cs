/*
 * The lines of AddPersonalModule whose classes do not compile yet (see the README).
 * This piece stays on the exclusion list until they do; then its lines go back into
 * AddPersonalModule and the piece is deleted.
 */
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Personal.Servicios
{
    public static partial class PersonalServiceCollectionExtensions
    {
        static partial void AgregarPendientes(IServiceCollection services)
        {
            services.AddHostedService<SincroniaPersonalService>();
        }
    }
}
