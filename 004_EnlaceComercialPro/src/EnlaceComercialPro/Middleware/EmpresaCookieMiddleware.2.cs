using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Middleware;

/// <summary>
/// Middleware que lee la cookie ECP_Empresa y la expone via HttpContext.Items["TenantId"].
/// Si no existe la cookie o el valor no esta en el registry (ni en los aliases legacy),
/// se usa el tenant default del registry. Si el registry esta vacio, el item queda sin asignar.
/// </summary>
public class EmpresaCookieMiddleware
{
    /// <summary>
    /// GetTenantId reads CONTEXT_KEY. Renaming either constant changes what existing cookies and
    /// readers match.
    /// </summary>
    public const string COOKIE_NAME = "ECP_Empresa";
    public const string CONTEXT_KEY = "TenantId";

    private readonly RequestDelegate _next;

    // Mapa de aliases legacy → EmpresaId canonical.
    // Las cookies con un alias legacy se migran de forma transparente al EmpresaId canonical.
    private static readonly IReadOnlyDictionary<string, string> _legacyAliases =
        new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "XENON", "DALTAREL" },
            { "OBLEVIK", "TALLAREN" },
        };

    public EmpresaCookieMiddleware(RequestDelegate next)
    {
        _next = next;
    }

    /// <summary>
    /// The registry and logger come in per request as InvokeAsync parameters, not through the
    /// constructor. An exact registry match is tried first, then a legacy alias, else the cookie is
    /// cleared.
    /// </summary>
    public async Task InvokeAsync(HttpContext context, BridgePoolRegistry registry, ILogger<EmpresaCookieMiddleware> logger)
    {
        string? tenantId = null;

        if (context.Request.Cookies.TryGetValue(COOKIE_NAME, out var cookieEmpresaId)
            && !string.IsNullOrWhiteSpace(cookieEmpresaId))
        {
            // An exact match wins before alias lookup, so a value that is both registered and an
            // alias is kept as sent.
            if (registry.Contains(cookieEmpresaId))
            {
                tenantId = cookieEmpresaId;
            }
            else if (_legacyAliases.TryGetValue(cookieEmpresaId, out var canonical) && registry.Contains(canonical))
            {
                // Cookie legacy migrada al canonical
                logger.LogInformation(
                    "[EmpresaCookie] Cookie legacy '{Legacy}' migrada a canonical '{Canonical}'",
                    cookieEmpresaId, canonical);
                // Rewrites the cookie to the canonical id, so later requests skip the alias path.
                SetEmpresaCookie(context, canonical);
                tenantId = canonical;
            }
            else
            {
                logger.LogWarning(
                    "[EmpresaCookie] Cookie ECP_Empresa='{Value}' NO valida (no esta en registry ni en aliases legacy). Borrando cookie y usando default.",
                    cookieEmpresaId);
                // After the cookie is cleared, the request still falls through to the default
                // tenant.
                ClearEmpresaCookie(context);
            }
        }

        // Fallback al tenant por defecto del registry. Si el registry esta vacio,
        // tenantId queda null.
        if (string.IsNullOrWhiteSpace(tenantId))
        {
            try
            {
                // An empty registry surfaces as InvalidOperationException. Any other exception
                // from GetDefault propagates.
                tenantId = registry.GetDefault().EmpresaId;
            }
            catch (InvalidOperationException ex)
            {
                logger.LogError(ex, "[EmpresaCookie] Registry vacio, no se pudo resolver tenant default");
            }
        }

        // The item is only set when non-empty, so GetTenantId returns null rather than an empty
        // string.
        if (!string.IsNullOrWhiteSpace(tenantId))
        {
            context.Items[CONTEXT_KEY] = tenantId;
        }

        await _next(context);
    }

    private static void SetEmpresaCookie(HttpContext context, string empresaId)
    {
        // Lasts 8 hours. Secure follows the request scheme, so the cookie is still sent over plain
        // HTTP.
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

    private static void ClearEmpresaCookie(HttpContext context)
    {
        // Path must match the one used when appending, or the browser keeps the cookie.
        context.Response.Cookies.Delete(COOKIE_NAME, new CookieOptions
        {
            HttpOnly = true,
            Secure = context.Request.IsHttps,
            SameSite = SameSiteMode.Strict,
            Path = "/"
        });
    }
}

/// <summary>
/// Extension methods para registrar el middleware y leer el tenant actual desde HttpContext.
/// </summary>
public static class EmpresaCookieMiddlewareExtensions
{
    public static IApplicationBuilder UseEmpresaCookie(this IApplicationBuilder app)
        => app.UseMiddleware<EmpresaCookieMiddleware>();

    /// <summary>
    /// Lee el TenantId del HttpContext. Los servicios lo usan para resolver la BridgeService correcta.
    /// </summary>
    public static string? GetTenantId(this HttpContext ctx)
        => ctx.Items.TryGetValue(EmpresaCookieMiddleware.CONTEXT_KEY, out var v) ? v as string : null;
}
