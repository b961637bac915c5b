/*
 * Registers the MVC layer. Every controller action runs under the scoped GlobalExceptionFilter,
 * and requests from the named ApiMaestra client pass through FechaHoraHandler.
 */
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Registro del portal MVC y de sus dependencias.</summary>
public static class RegistroMvcPortal
{
    /// <summary>Registra el <c>GlobalExceptionFilter</c>, el motor MVC y el handler FechaHora del
    /// cliente HTTP <c>ApiMaestra</c>.</summary>
    public static void AgregarMvc(IServiceCollection services, IConfiguration configuracion)
    {
        services.AddScoped<GlobalExceptionFilter>();
        // AddService resolves the filter from the container, which is why it is registered on the
        // line above.
        services.AddControllersWithViews(opts => opts.Filters.AddService<GlobalExceptionFilter>());
        services.AddHttpContextAccessor();
        services.AddTransient<FechaHoraHandler>();
        services.AddHttpClient("ApiMaestra").AddHttpMessageHandler<FechaHoraHandler>();
    }
}
