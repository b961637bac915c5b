using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Middleware;

/// <summary>
/// Valida y propaga la cookie <c>ECP_Empresa</c> en cada request.
/// Resuelve el tenant contra <see cref="BridgePoolRegistry"/>:
///   · Cookie válida + empresa existe en Bridges.ini → se respeta.
///   · Cookie con alias conocido → se reescribe al key canónico.
///   · Cookie sin empresa correspondiente → se borra del navegador, se usa default.
///   · Sin cookie → default del INI.
/// Propaga el tenant resuelto en HttpContext.Items["TenantId"] para consumo downstream.
/// </summary>
public class EmpresaCookieMiddleware
{
    public const string COOKIE_NAME = "ECP_Empresa";
    public const string CONTEXT_KEY = "TenantId";

    /// <summary>
    /// Alias de altaId que mapean al key canónico de la empresa.
    /// </summary>
    private static readonly IReadOnlyDictionary<string, string> Aliases = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
    {
        ["42766DF6-1190-11F1-808F-802BF9616A9F"] = "transg66",
        ["0F25C57B-23D0-11F1-AD0A-AFCF975AD116"] = "demo36",
    };

    private readonly RequestDelegate _next;

    public EmpresaCookieMiddleware(RequestDelegate next) => _next = next;

    public async Task InvokeAsync(HttpContext context, BridgePoolRegistry registry, ILogger<EmpresaCookieMiddleware> logger)
    {
        // Resolver qué empresa usar
        string? resolvedKey = null;

        if (context.Request.Cookies.TryGetValue(COOKIE_NAME, out var cookieValue) && !string.IsNullOrWhiteSpace(cookieValue))
        {
            // Opción 1: cookie apunta a una empresa que existe en Bridges.ini
            if (registry.Contains(cookieValue))
            {
                resolvedKey = cookieValue;
            }
            // Opción 2: alias canónico
            else if (Aliases.TryGetValue(cookieValue, out var canonicalAlias) && registry.Contains(canonicalAlias))
            {
                logger.LogInformation("[COOKIE-MW] Alias {OldKey} → {NewKey}", cookieValue, canonicalAlias);
                SetCookie(context, canonicalAlias);
                resolvedKey = canonicalAlias;
            }
            // Opción 3: la cookie no corresponde a ninguna empresa
            else
            {
                logger.LogWarning("[COOKIE-MW] Cookie '{Value}' no corresponde a ninguna empresa. Limpiando y usando default.", cookieValue);
                ClearCookie(context);
            }
        }

        // Fallback al default del INI
        if (string.IsNullOrWhiteSpace(resolvedKey) && registry.GetAll().Count > 0)
        {
            try
            {
                resolvedKey = registry.GetDefault().EmpresaId;
            }
            catch (InvalidOperationException ex)
            {
                logger.LogError(ex, "[COOKIE-MW] No hay empresa default configurada.");
            }
        }

        if (!string.IsNullOrWhiteSpace(resolvedKey))
        {
            context.Items[CONTEXT_KEY] = resolvedKey;
        }

        await _next(context);
    }

    private static void SetCookie(HttpContext context, string empresaId)
    {
        context.Response.Cookies.Append(COOKIE_NAME, empresaId, new CookieOptions
        {
            HttpOnly = true,
            Secure = context.Request.IsHttps,
            SameSite = SameSiteMode.Strict,
            Expires = DateTimeOffset.UtcNow.AddHours(8),
            IsEssential = true,
            Path = "/"
        });
    }

    private static void ClearCookie(HttpContext context)
    {
        context.Response.Cookies.Delete(COOKIE_NAME, new CookieOptions
        {
            HttpOnly = true,
            Secure = context.Request.IsHttps,
            SameSite = SameSiteMode.Strict,
            Path = "/"
        });
    }
}

public static class EmpresaCookieMiddlewareExtensions
{
    public static IApplicationBuilder UseEmpresaCookie(this IApplicationBuilder app)
        => app.UseMiddleware<EmpresaCookieMiddleware>();

    /// <summary>
    /// Recupera el tenantId resuelto por UseEmpresaCookie. Fallback defensivo:
    /// si el middleware no corrió (ordering issue, background call), retorna null.
    /// </summary>
    public static string? GetTenantId(this HttpContext ctx)
        => ctx.Items.TryGetValue(EmpresaCookieMiddleware.CONTEXT_KEY, out var v) ? v as string : null;
}
