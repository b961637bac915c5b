/*
 * Gates an action on the module toggle and the license, in that order. Unless SoloLicencia is set,
 * an inactive main module is answered by BlockDesactivado. Next come the checks for license
 * validity, the trial block list, and the main or a fallback module in the license, each failing
 * through BlockRequest. A missing toggle or license service skips its own check, and the two block
 * methods classify requests differently.
 */
using System.Linq;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Filters;

/// <summary>
/// Attribute aplicable a clase o método de controller/PageModel que requiere un módulo de licencia.
/// Soporta múltiples módulos alternativos (ej: Caja OR CashFlow).
/// </summary>
[AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true, Inherited = true)]
public class RequiresModuleAttribute : Attribute, IAuthorizationFilter
{
    private readonly string _moduleName;
    private readonly string[] _fallbackModules;

    /// <summary>
    /// Cuando es <c>true</c>, el filtro NO consulta el toggle de
    /// activacion por modulo; solo verifica la licencia. Permite que el admin
    /// siempre pueda re-activar un modulo que el mismo desactivo.
    /// </summary>
    public bool SoloLicencia { get; set; }

    /// <param name="moduleName">Módulo principal requerido.</param>
    /// <param name="fallbackModules">Módulos alternativos que también dan acceso (OR).</param>
    public RequiresModuleAttribute(string moduleName, params string[] fallbackModules)
    {
        _moduleName = moduleName;
        // A null fallback list becomes empty, which leaves only the main module able to grant
        // access.
        _fallbackModules = fallbackModules ?? System.Array.Empty<string>();
    }

    public void OnAuthorization(AuthorizationFilterContext context)
    {
        if ((context.ActionDescriptor.EndpointMetadata ?? System.Array.Empty<object>())
            .Any(em => em is IAllowAnonymous))
            return;

        // The toggle check looks only at the main module; fallback modules are never checked
        // against the toggle.
        var toggle = context.HttpContext.RequestServices.GetService<ModuleToggleService>();

        // Modulo desactivado por el toggle (salvo que el filtro sea solo de licencia).
        if (!SoloLicencia && toggle != null && toggle.EstaInactivo(_moduleName))
        {
            BlockDesactivado(context);
            return;
        }

        var licenseService = context.HttpContext.RequestServices.GetService<ILicenseService>();
        if (licenseService == null)
            return; // If license service isn't registered (e.g., dev), allow all.

        var license = licenseService.GetCachedLicense();

        if (!license.IsValid)
        {
            BlockRequest(context);
            return;
        }

        // Trial: se bloquean los modulos listados en TrialBlocked, salvo plan pro.
        if (license.IsTrial
            && license.TrialBlocked is { Count: > 0 }
            && !string.Equals(license.Plan, SynoBex.Services.LicenseService.PlanPro, StringComparison.OrdinalIgnoreCase)
            && license.TrialBlocked.Contains(_moduleName, StringComparer.OrdinalIgnoreCase))
        {
            // All four conditions must hold: trial, a non-empty TrialBlocked, a plan other than
            // PlanPro, and the module listed (case-insensitive). A trial "basic" plan with
            // TrialBlocked {"Caja"} blocks module "caja" even when Modules contains it, because
            // this check comes before the Modules check.
            BlockRequest(context);
            return;
        }

        // Verificar si tiene acceso (módulo principal o algún alternativo)
        bool hasAccess = license.Modules != null && license.Modules.Contains(_moduleName, StringComparer.OrdinalIgnoreCase);

        // Example: RequiresModule("Caja","CashFlow") with Modules {"cashflow"} grants access
        // through the fallback. Null Modules always ends in a block.
        if (!hasAccess && _fallbackModules.Length > 0)
        {
            foreach (var fallback in _fallbackModules)
            {
                if (license.Modules != null && license.Modules.Contains(fallback, StringComparer.OrdinalIgnoreCase))
                {
                    hasAccess = true;
                    break;
                }
            }
        }

        if (!hasAccess)
        {
            BlockRequest(context);
        }
    }

    /// <summary>
    /// Modulo desactivado por el toggle de activacion de modulos.
    /// Render JSON 403 para XHR; redirect para page nav.
    /// </summary>
    private void BlockDesactivado(AuthorizationFilterContext context)
    {
        // The redirect target comes from MapaModulos; a null fragment redirects to "/".
        var fragmento = MapaModulos.ModuloPermisoFragment(_moduleName);
        if (ModuloActivoAttribute.EsNavegacion(context.HttpContext.Request))
        {
            context.Result = new RedirectResult($"/{Uri.EscapeDataString(fragmento ?? "")}");
            return;
        }

        context.Result = new JsonResult(new
        {
            error = "Módulo desactivado",
            message = "El módulo está desactivado para esta sucursal.",
            disabled_module = fragmento
        })
        {
            StatusCode = 403
        };
    }

    private void BlockRequest(AuthorizationFilterContext context)
    {
        // Detect if this is an AJAX/API request or a page navigation
        var isAjax = context.HttpContext.Request.Headers["X-Requested-With"] == "XMLHttpRequest";
        // A request counts as JSON when X-Requested-With is XMLHttpRequest, Accept contains
        // "application/json" (case-sensitive substring), or the path ends in "/Save". Anything
        // else is redirected to /Default?sinLicencia= followed by the escaped module name.
        var isJsonRequest = context.HttpContext.Request.Headers["Accept"].ToString().Contains("application/json")
                         || context.HttpContext.Request.Path.Value.EndsWith("/Save", StringComparison.OrdinalIgnoreCase);

        if (isAjax || isJsonRequest)
        {
            context.Result = new JsonResult(new
            {
                error = "Licencia requerida",
                message = "Este módulo no está incluido en tu licencia actual. Contacta a tu proveedor para conocer los planes disponibles.",
                expected_module = _moduleName
            })
            {
                StatusCode = 403
            };
        }
        else
        {
            // Page navigation: redirect to Default
            context.Result = new RedirectResult($"/Default?sinLicencia={Uri.EscapeDataString(_moduleName)}");
        }
    }
}
