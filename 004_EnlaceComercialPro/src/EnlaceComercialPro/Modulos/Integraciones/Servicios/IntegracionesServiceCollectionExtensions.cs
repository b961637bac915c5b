/*
 * Registers the shared cookie store, a named HTTP client for the marketplace and the scoped
 * services that use them.
 */
using System;
using System.Net.Http;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Integraciones.Servicios
{
    public static class IntegracionesServiceCollectionExtensions
    {
        public static IServiceCollection AddIntegracionesModule(this IServiceCollection services)
        {
            // As a singleton, a cookie saved in one request is read by the scoped licence service
            // in later requests.
            services.AddSingleton<ICotizadorCookieStore, CotizadorCookieStore>();

            // Cliente HTTP dedicado al marketplace (licencia).
            services.AddHttpClient("britevex-marketplace", c =>
            {
                // When this timeout elapses, the call ends with OperationCanceledException and
                // ConsultarAsync reports the marketplace as unavailable. Turning off redirects
                // lets its 3xx branch see those replies, and turning off cookies means only the
                // per-request Cookie header is sent.
                c.Timeout = TimeSpan.FromSeconds(12);
            })
            // Sin redirects automáticos y sin cookie global (la sesión se adjunta por request).
            .ConfigurePrimaryHttpMessageHandler(() => new HttpClientHandler
            {
                AllowAutoRedirect = false,
                UseCookies = false
            });

            // Scoped, so each request gets its own instance, built on the shared store and the
            // client factory.
            services.AddScoped<IBritevexMarketplaceLicenciaService, BritevexMarketplaceLicenciaService>();
            services.AddScoped<ISibuacCliente, SibuacCliente>();
            return services;
        }
    }
}
