/*
 * Blocks an action or page when ModuleToggleService reports any listed module key as inactive.
 * Requests that EsNavegacion classifies as navigation are redirected, and all others get a 403
 * JSON naming the module. EsNavegacion is public and is also used by RequiresModuleAttribute.
 */
using System.Linq;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Filters;

/// <summary>
/// Gate de action/page por claves de modulo activa-inactiva desde el toggle
/// de modulos.
///
/// Es independiente de la licencia: si CUALQUIERA de las claves dadas figura
/// desactivada en el toggle, la accion responde 403 (o redirige si es una
/// navegacion de pagina). Si ninguna aparece como inactiva, pasa.
/// </summary>
[AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true, Inherited = true)]
public sealed class ModuloActivoAttribute : Attribute, IAuthorizationFilter
{
    public string[] Claves { get; }

    public ModuloActivoAttribute(params string[] claves)
    {
        // A null array becomes empty, and OnAuthorization then passes at once.
        Claves = claves ?? System.Array.Empty<string>();
    }

    public void OnAuthorization(AuthorizationFilterContext context)
    {
        if (Claves.Length == 0) return;

        // Endpoints carrying IAllowAnonymous metadata, or an app with no registered toggle
        // service, skip the check.
        if ((context.ActionDescriptor.EndpointMetadata ?? System.Array.Empty<object>())
            .Any(m => m is IAllowAnonymous))
            return;

        var toggle = context.HttpContext.RequestServices.GetService<ModuleToggleService>();
        if (toggle == null) return;

        // Desactivado si CUALQUIERA de las claves figura inactiva en el toggle.
        var inactivo = Claves.FirstOrDefault(c => toggle.EstaInactivoConfig(c));
        // The first inactive key in declaration order wins; with Claves {"caja","stock"} and only
        // "stock" inactive, inactivo is "stock".
        if (inactivo == null) return;

        if (EsNavegacion(context.HttpContext.Request))
        {
            // Redirects to the escaped key as a root path, for example "/stock".
            context.Result = new RedirectResult($"/{Uri.EscapeDataString(inactivo)}");
            return;
        }

        context.Result = new JsonResult(new
        {
            error = "Módulo desactivado",
            message = "El módulo está desactivado para esta sucursal.",
            disabled_module = inactivo
        })
        {
            StatusCode = 403
        };
    }

    public static bool EsNavegacion(Microsoft.AspNetCore.Http.HttpRequest req)
    {
        var accept = req.Headers["Accept"].ToString();
        if (req.Method.Equals("GET", StringComparison.OrdinalIgnoreCase)
            || req.Method.Equals("POST", StringComparison.OrdinalIgnoreCase))
        {
            if (accept.Equals("*/*", StringComparison.OrdinalIgnoreCase)
                || accept.Equals("application/json", StringComparison.OrdinalIgnoreCase))
                return false;

            if (string.IsNullOrEmpty(accept) || accept.Contains("text/html", StringComparison.OrdinalIgnoreCase))
            {
                if ((!string.IsNullOrEmpty(accept) && req.Method.Equals("GET", StringComparison.OrdinalIgnoreCase))
                    || req.Headers["Content-Type"].ToString().Contains("x-www-form-urlencoded", StringComparison.OrdinalIgnoreCase))
                    return req.Headers["X-Requested-With"] != "XMLHttpRequest";
            }
            return false;
        }
        return false;
    }
}
