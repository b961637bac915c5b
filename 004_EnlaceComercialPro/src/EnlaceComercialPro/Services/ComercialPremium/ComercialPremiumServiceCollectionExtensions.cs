/*
 * Plugs the ComercialPremium module into the app. The customer service is registered as scoped, so
 * each request gets one instance, and a Razor expander puts the module's Views folder ahead of the
 * default view locations.
 */
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Services.ComercialPremium;

public static class ComercialPremiumServiceCollectionExtensions
{
    public static IServiceCollection AddComercialPremiumModule(this IServiceCollection services)
    {
        services.AddScoped<IComercialPremiumService, ComercialPremiumService>();

        services.Configure<Microsoft.AspNetCore.Mvc.Razor.RazorViewEngineOptions>(options =>
            options.ViewLocationExpanders.Add(new ComercialPremiumViewLocationExpander()));

        return services;
    }
}

public sealed class ComercialPremiumViewLocationExpander : Microsoft.AspNetCore.Mvc.Razor.IViewLocationExpander
{
    public void PopulateValues(Microsoft.AspNetCore.Mvc.Razor.ViewLocationExpanderContext context) { }

    public IEnumerable<string> ExpandViewLocations(
        Microsoft.AspNetCore.Mvc.Razor.ViewLocationExpanderContext context,
        IEnumerable<string> viewLocations)
    {
        // In these patterns {0} is the view name and {1} the controller name, so a view may sit
        // directly in Views or in a subfolder named after its controller.
        return new[]
        {
            "/Modulos/ComercialPremium/Views/{0}.cshtml",
            "/Modulos/ComercialPremium/Views/{0}/{1}.cshtml",
        }.Concat(viewLocations);
    }
}
