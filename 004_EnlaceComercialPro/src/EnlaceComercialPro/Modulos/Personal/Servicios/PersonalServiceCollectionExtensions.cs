/*
 * Registers the personnel module in dependency injection: four concrete services and the SUA
 * validator are scoped, so each scope gets its own instance, while three background services start
 * and stop with the host.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Extensions.DependencyInjection;
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Servicios
{
    public static partial class PersonalServiceCollectionExtensions
    {
        public static IServiceCollection AddPersonalModule(this IServiceCollection services)
        {
            services.AddScoped<MovilPersonalServicio>();
            services.AddScoped<AltaDocumentosServicio>();
            services.AddScoped<ExpedienteFormatosService>();
            services.AddScoped<PaquetePlantaService>();

            // Consumers resolve the interface rather than ValidadorSuaService itself.
            services.AddScoped<IValidadorSuaService, ValidadorSuaService>();
            services.AddHostedService<IdseEmisionAutoService>();

            services.AddHostedService<SincBritevexService>();

            AgregarPendientes(services);
            return services;
        }

        static partial void AgregarPendientes(IServiceCollection services);
    }
}
