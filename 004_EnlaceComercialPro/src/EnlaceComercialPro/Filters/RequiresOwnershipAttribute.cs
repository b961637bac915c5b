/*
 * Builds a RequiresOwnershipFilter from IResourceOwnershipGuard and a logger resolved from the
 * given provider, passing the stored resource type and action parameter name, which defaults to
 * "id".
 */
using EnlaceComercialPro.Services.Security;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Filters;

[AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
public sealed class RequiresOwnershipAttribute : Attribute, IFilterFactory
{
    public ResourceType Tipo { get; }
    public string ParamName { get; }

    public RequiresOwnershipAttribute(ResourceType tipo, string paramName = "id")
    {
        Tipo = tipo;
        ParamName = paramName;
    }

    /// <summary>
    /// Not reusable, so CreateInstance runs per request and each filter gets services from that
    /// request's scope.
    /// </summary>
    public bool IsReusable => false;

    public IFilterMetadata CreateInstance(IServiceProvider serviceProvider)
    {
        // GetRequiredService throws if the guard or logger is not registered; the other filters
        // here let the request pass when a service is missing.
        var guard = serviceProvider.GetRequiredService<IResourceOwnershipGuard>();
        var logger = serviceProvider.GetRequiredService<ILogger<RequiresOwnershipFilter>>();
        return new RequiresOwnershipFilter(guard, logger, Tipo, ParamName);
    }
}
