/*
 * Authenticates integration calls. It takes the key from X-Api-Key or, failing that, from a Bearer
 * Authorization header, and validates it through IApiKeyService. It short-circuits with 401 for a
 * rejected key, or 503 when configuration switches the CRM module off. Only after both checks pass
 * does it store the result under ItemKey and run the action.
 */
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Crm.Servicios.Api;
using SynoBex.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Api;

/// <summary>
/// Filtro que valida el Api Key del request (cabecera X-Api-Key o Bearer).
/// Si es válido deja el contexto en HttpContext.Items["ApiKeyValidada"] (ApiKeyValidada)
/// para que el controlador lo lea.
/// </summary>
public class ApiKeyAuthFilter : IAsyncActionFilter
{
    public const string ItemKey = "ApiKeyValidada";

    private readonly IApiKeyService _keys;

    public ApiKeyAuthFilter(IApiKeyService keys)
    {
        _keys = keys;
    }

    public async Task OnActionExecutionAsync(ActionExecutingContext ctx, ActionExecutionDelegate next)
    {
        var req = ctx.HttpContext.Request;
        string api = req.Headers["X-Api-Key"].ToString();

        // Fallback: Bearer (por si algún conector prefiere Authorization).
        if (string.IsNullOrWhiteSpace(api))
        {
            var auth = req.Headers["Authorization"].ToString();
            if (!string.IsNullOrWhiteSpace(auth) &&
                auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
            {
                // Skips the seven characters of "Bearer ", so "Bearer abc " yields "abc".
                // Otherwise the value stays blank and is still passed to the validator.
                api = auth.Substring(7).Trim();
            }
        }

        var valida  = await _keys.ValidarAsync(api);
        // A result without EmpresaId is treated like no result.
        if (valida == null || string.IsNullOrWhiteSpace(valida.EmpresaId))
        {
            ctx.Result = new UnauthorizedObjectResult(new { ok = false, error = "API key inválida o revocada." });
            return;
        }

        // Módulo completo INACTIVO (config.ModulosActivos) → las APIs deben
        // reflejarlo, no seguir atendiendo. 503 con mensaje claro.
        var toggles = ctx.HttpContext.RequestServices
            .GetService(typeof(ModuleToggleService)) as ModuleToggleService;
        // When the toggle service is not registered, the module check is skipped. Because the key
        // check comes first, bad keys get 401 even while CRM is off.
        if (toggles != null && toggles.EstaInactivoConfig("Crm"))
        {
            ctx.Result = new ObjectResult(new { ok = false, error = "CRM desactivado temporalmente." })
            {
                StatusCode = StatusCodes.Status503ServiceUnavailable
            };
            return;
        }

        ctx.HttpContext.Items[ItemKey] = valida;

        await next();
    }
}
