/*
 * Guards an MVC action by reading a record id from the request and asking the ownership guard
 * whether the current user may reach that record of the configured type. The id is looked up in
 * the action arguments, then the route values, then the query string, and a missing id is denied
 * as if forbidden. Only an Ok result lets the action run. NotFound becomes a 404, and any other
 * result becomes a 403 or a redirect to the start page, sent as JSON for API-like requests.
 */
using EnlaceComercialPro.Services.Security;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;

namespace EnlaceComercialPro.Filters;

public sealed class RequiresOwnershipFilter : IAsyncActionFilter
{
    private readonly IResourceOwnershipGuard _guard;
    private readonly ILogger<RequiresOwnershipFilter> _logger;
    private readonly ResourceType _tipo;
    private readonly string _paramName;

    /// <summary>
    /// The resource type and parameter name fix, for each use of the filter, which kind of record
    /// is checked and which request value holds its id.
    /// </summary>
    public RequiresOwnershipFilter(IResourceOwnershipGuard guard, ILogger<RequiresOwnershipFilter> logger, ResourceType tipo, string paramName)
    {
        _guard = guard; _logger = logger; _tipo = tipo; _paramName = paramName;
    }

    public async Task OnActionExecutionAsync(ActionExecutingContext context, ActionExecutionDelegate next)
    {
        var id = ExtractId(context, _paramName);
        if (id == null)
        {
            _logger.LogWarning("RequiresOwnership: parámetro '{Param}' no identificado en {Action}", _paramName, context.ActionDescriptor.DisplayName);
            context.Result = Denied(context, OwnershipResult.Forbid);
            return;
        }

        var result = await _guard.CheckAsync(context.HttpContext.User, _tipo, id.Value);
        if (result != OwnershipResult.Allow) { context.Result = Denied(context, result); return; }
        await next();
    }

    /// <summary>
    /// Each source is tried in turn, moving on when a value is absent or not a whole number. For
    /// example, an argument "abc" falls through to the route, and a query "?id=5&amp;id=6" joins to
    /// "5,6" and fails to parse.
    /// </summary>
    private static long? ExtractId(ActionExecutingContext context, string name)
    {
        if (context.ActionArguments.TryGetValue(name, out var argValue) && argValue != null)
        {
            if (argValue is long l) return l;
            if (argValue is int i) return i;
            if (long.TryParse(argValue.ToString(), out var parsed)) return parsed;
        }
        if (context.RouteData.Values.TryGetValue(name, out var routeValue) && routeValue != null && long.TryParse(routeValue.ToString(), out var routeParsed))
            return routeParsed;
        if (context.HttpContext.Request.Query.TryGetValue(name, out var q) && long.TryParse(q.ToString(), out var queryParsed))
            return queryParsed;
        return null;
    }

    private static IActionResult Denied(ActionExecutingContext context, OwnershipResult result)
    {
        // A request counts as API-like when it has a JSON Content-Type, an X-Requested-With header
        // containing application/json or XMLHttpRequest, or a path containing /api/.
        var wantsJson = context.HttpContext.Request.Headers["Content-Type"].ToString().Contains("json", StringComparison.OrdinalIgnoreCase);
        var isApi = context.HttpContext.Request.Headers["X-Requested-With"].ToString().Contains("application/json", StringComparison.OrdinalIgnoreCase)
                    || context.HttpContext.Request.Headers["X-Requested-With"].ToString().Contains("XMLHttpRequest", StringComparison.OrdinalIgnoreCase)
                    || context.HttpContext.Request.Path.Value?.Contains("/api/", StringComparison.OrdinalIgnoreCase) == true;

        if (result == OwnershipResult.NotFound)
        {
            return (isApi || wantsJson)
                ? new JsonResult(new { error = "not_found", message = "No se encontró el recurso." }) { StatusCode = 404 }
                : new NotFoundResult();
        }
        return (isApi || wantsJson)
            ? new JsonResult(new { error = "forbidden", message = "No tienes permisos para acceder a este recurso." }) { StatusCode = 403 }
            : new RedirectResult("/Acceso/PaginaInicio");
    }
}
