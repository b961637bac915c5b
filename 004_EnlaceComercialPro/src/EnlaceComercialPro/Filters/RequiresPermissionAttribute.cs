/*
 * Authorization filter that lets a request through when the action allows anonymous access, the
 * user holds one of three administrative roles, the role is listed in RolesAdicionales, or the
 * comma-separated permissions claim contains at least one required permission. Unauthenticated
 * users get a challenge. Everyone else is blocked with a 403 JSON body or a redirect.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using System.Security.Claims;

namespace EnlaceComercialPro.Filters;

[AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true)]
public class RequiresPermissionAttribute : Attribute, IAuthorizationFilter
{
    private readonly string[] _permissions;

    public string RolesAdicionales { get; set; } = "";

    /// <summary>
    /// Several attributes may be stacked, and each blocks on its own, so all stacked attributes
    /// must pass. Within one attribute, a single matching permission is enough. An attribute with
    /// no permissions passes only through the role checks.
    /// </summary>
    public RequiresPermissionAttribute(params string[] permissions)
    {
        _permissions = permissions ?? Array.Empty<string>();
    }

    public void OnAuthorization(AuthorizationFilterContext context)
    {
        if (context.ActionDescriptor.EndpointMetadata.Any(em => em is IAllowAnonymous))
            return;

        var user = context.HttpContext.User;
        if (user == null || !user.Identity!.IsAuthenticated)
        {
            context.Result = new ChallengeResult();
            return;
        }

        var roleRaw = user.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Role)?.Value ?? "";
        if (string.Equals(roleRaw, "Administrador", StringComparison.OrdinalIgnoreCase)
            || string.Equals(roleRaw, "Super Administrador", StringComparison.OrdinalIgnoreCase)
            || string.Equals(roleRaw, "Supervisor", StringComparison.OrdinalIgnoreCase))
        {
            return;
        }

        if (!string.IsNullOrEmpty(RolesAdicionales))
        {
            // The list is pipe-separated. For example, "Ventas | Cobranza" yields two roles, which
            // are compared case-insensitively with the role claim.
            var allowed = RolesAdicionales.Split('|', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
            if (allowed.Contains(roleRaw, StringComparer.OrdinalIgnoreCase))
            {
                return;
            }
        }

        var userPermsRaw = user.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Permissions)?.Value ?? "";
        var userPermsList = userPermsRaw.Split(',')
                                       .Select(p => p.Trim())
                                       .Where(p => !string.IsNullOrEmpty(p))
                                       .ToList();

        // Unlike the role checks, this comparison is case-sensitive, so a claim "comercialpremium"
        // does not satisfy "ComercialPremium".
        bool hasAccess = _permissions.Any(reqPerm => userPermsList.Contains(reqPerm));

        if (!hasAccess)
        {
            BlockRequest(context);
        }
    }

    private void BlockRequest(AuthorizationFilterContext context)
    {
        var wantsJson = context.HttpContext.Request.Headers["Content-Type"].ToString().Contains("json", StringComparison.OrdinalIgnoreCase);
        var isApi = context.HttpContext.Request.Headers["X-Requested-With"].ToString().Contains("application/json")
                    || context.HttpContext.Request.Path.Value?.Contains("/api/", StringComparison.OrdinalIgnoreCase) == true;

        if (isApi || wantsJson)
        {
            context.Result = new JsonResult(new
            {
                error = "sin_permiso",
                message = "No tienes el permiso necesario para acceder a este recurso."
            })
            { StatusCode = 403 };
        }
        else
        {
            context.Result = new RedirectResult("/Acceso/PaginaInicio");
        }
    }
}
