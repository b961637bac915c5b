/*
 * Registers the marketing services per request scope and adds the campaign processor as a hosted
 * service that runs alongside the host; it returns the collection so calls can chain.
 */
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

public static class MarketingServiceCollectionExtensions
{
	public static IServiceCollection AddMarketingModule(this IServiceCollection services)
	{
		services.AddScoped<ICampanasService, CampanasService>();
		services.AddScoped<IWhatsAppCampanasService, WhatsAppCampanasService>();
		services.AddScoped<ILandingPageService, LandingPageService>();
		services.AddScoped<IMarketingDashboardService, MarketingDashboardService>();
		services.AddHostedService<CampanaProcesadorService>();
		return services;
	}
}
