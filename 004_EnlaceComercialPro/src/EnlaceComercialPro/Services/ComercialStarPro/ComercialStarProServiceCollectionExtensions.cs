/*
 * Adds the ComercialStarPro module's view folders to Razor view lookup; it registers no services.
 * When a view is resolved, the expander puts the module's Ventas folder and its BR subfolder ahead
 * of every location the engine already knows. A view file there therefore wins over one with the
 * same name in the default folders.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Services.ComercialStarPro;

public static class ComercialStarProServiceCollectionExtensions
{
    /// <summary>
    /// Registra o módulo ComercialStarPro.
    /// Expande as views "Modulos\ComercialStarPro\Ventas\{View}.cshtml"
    /// para localizar em "/Modulos/ComercialStarPro/Ventas/{0}.cshtml".
    /// </summary>
    public static IServiceCollection AddComercialStarProModule(this IServiceCollection services)
    {
        // Configure only queues this action, so the expander is added when the Razor view engine
        // options are built.
        services.Configure<Microsoft.AspNetCore.Mvc.Razor.RazorViewEngineOptions>(options =>
            options.ViewLocationExpanders.Add(new ComercialStarProViewLocationExpander()));

        return services;
    }
}

/// <summary>
/// Adiciona views ComercialStarPro ao caminho de busca do Razor.
/// Formato original (VB.NET): Modulos\ComercialStarPro\Ventas\{View}.cshtml
/// Formato .NET 8 Razor:      /Modulos/ComercialStarPro/Ventas/{0}.cshtml
/// </summary>
public sealed class ComercialStarProViewLocationExpander : Microsoft.AspNetCore.Mvc.Razor.IViewLocationExpander
{
    /// <summary>
    /// No values are added to the lookup context, so the expanded list is the same for every
    /// request and can be cached under one key.
    /// </summary>
    public void PopulateValues(Microsoft.AspNetCore.Mvc.Razor.ViewLocationExpanderContext context) { }

    public IEnumerable<string> ExpandViewLocations(
        Microsoft.AspNetCore.Mvc.Razor.ViewLocationExpanderContext context,
        IEnumerable<string> viewLocations)
    {
        return new[]
        {
            "/Modulos/ComercialStarPro/Ventas/{0}.cshtml",
            "/Modulos/ComercialStarPro/Ventas/BR/{0}.cshtml",
        }.Concat(viewLocations);
    }
}
