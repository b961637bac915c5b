/*
 * Registers the portal's security services at startup. Authorization requires a signed-in user by
 * default and adds a mobile policy. Rate limiting is fixed-window per client address and answers
 * rejections with 429. It also registers antiforgery, the cookie scheme whose principal
 * RevalidacionSesion.ValidarAsync rechecks, and the mobile token scheme. Limits, exemptions,
 * messages and the marker header all come from ReglasSeguridadPortal. The methods only add to the
 * given IServiceCollection, so the matching middleware must also be in the request pipeline.
 */
using EnlaceComercialPro.Services.Movil;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class SeguridadPortalRegistro
{
    public static void AgregarAutorizacion(IServiceCollection services)
    {
        services.AddAuthorization(options =>
        {
            // The fallback policy applies to every endpoint that has no authorization metadata of
            // its own, so an anonymous page must opt out explicitly.
            options.FallbackPolicy = new Microsoft.AspNetCore.Authorization.AuthorizationPolicyBuilder()
                .RequireAuthenticatedUser()
                .Build();

            // The user passes with a claim whose type, not its value, is either mobile permission
            // constant, or by being in the RolMaestro role.
            options.AddPolicy("RequireMovilMobile",
                p => p.RequireAssertion(ctx =>
                    ctx.User.HasClaim(c => c.Type is EnlaceComercialPro.Services.Permisos.InicioController.PermisoMovil or EnlaceComercialPro.Services.Permisos.InicioController.PermisoMovilDirecto)
                    || ctx.User.IsInRole(RolController.RolMaestro)));
            options.AddPolicy("Interno", p => p.RequireAssertion(ctx => ReglasSeguridadPortal.EsInterno(ctx.User)));
        });
    }

    public static void AgregarLimitesPeticiones(IServiceCollection services)
    {
        services.AddRateLimiter(options =>
        {
            options.GlobalLimiter = System.Threading.RateLimiting.PartitionedRateLimiter.Create<HttpContext, string>(httpContext =>
            {
                // Requests accepted by EsGetNoDatos all share one unlimited partition, "ver", so
                // they never count against any address's global window.
                if (ReglasSeguridadPortal.EsGuiaAsistencia(httpContext.Request.Method, httpContext.Request.Path.Value ?? ""))
                    return System.Threading.RateLimiting.RateLimitPartition.GetNoLimiter("ver");

                // All other requests are counted per client address under the Global limit.
                return ParticionPorIp(httpContext, ReglasSeguridadPortal.Global);
            });

            options.OnRejected = (context, token) => RespuestaLimiteRegistroAsync(context, token);

            // Each named policy also partitions per address. An endpoint using one is counted by
            // both the global limiter and its own policy, and either can reject.
            foreach (var (nombre, limite) in ReglasSeguridadPortal.Politicas)
            {
                options.AddPolicy(nombre, httpContext => ParticionPorIp(httpContext, limite));
            }
            foreach (var (nombre, regla) in ReglasSeguridadPortal.PoliticasControladores)
                options.AddPolicy(nombre, httpContext => ParticionPorIp(httpContext, ReglasSeguridadPortal.Politicas[regla]));
        });
    }

    /// <summary>
    /// The partition key is Prefijo followed by the client address, so counters of different limits
    /// never share a window. QueueLimit 0 rejects excess requests at once instead of queuing them,
    /// and the permits refill automatically at the end of each Ventana.
    /// </summary>
    private static System.Threading.RateLimiting.RateLimitPartition<string> ParticionPorIp(HttpContext httpContext, ReglasSeguridadPortal.Limite limite) =>
        System.Threading.RateLimiting.RateLimitPartition.GetFixedWindowLimiter(
            limite.Prefijo + httpContext.GetClientIpAddress(),
            _ => new System.Threading.RateLimiting.FixedWindowRateLimiterOptions
            {
                AutoReplenishment = true,
                PermitLimit = limite.Permisos,
                QueueLimit = 0,
                Window = limite.Ventana
            });

    private static async ValueTask RespuestaLimiteRegistroAsync(OnRejectedContext context, CancellationToken token)
    {
        var httpContext = context.HttpContext;

        // The wait is truncated to whole seconds, so 42.9 s is sent as "42". Without RetryAfter
        // metadata, the client is told 60 seconds.
        if (context.Lease.TryGetMetadata(System.Threading.RateLimiting.MetadataName.RetryAfter, out var retryAfter))
        {
            httpContext.Response.Headers["Retry-After"] = ((int)retryAfter.TotalSeconds).ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
        else
        {
            httpContext.Response.Headers["Retry-After"] = "60";
        }

        httpContext.Response.StatusCode = StatusCodes.Status429TooManyRequests;

        // The logged policy is the name from the endpoint's EnableRateLimiting attribute when one
        // exists, and "global" otherwise.
        var politica = httpContext.GetEndpoint()?.Metadata.GetMetadata<Microsoft.AspNetCore.RateLimiting.EnableRateLimitingAttribute>()?.PolicyName ?? "global";
        Console.WriteLine(ReglasSeguridadPortal.Telemetria429(
            httpContext.GetClientIpAddress(), httpContext.Request.Method, httpContext.Request.Path.Value ?? "",
            politica, httpContext.Response.Headers["Retry-After"].ToString()));

        var request = httpContext.Request;
        // Decides the response format from the method, the mobile client and token headers, and
        // Sec-Fetch-Mode.
        var esConsumidorExterno = !ReglasSeguridadPortal.Es429Navegacion(
            request.Method,
            request.Headers["Sec-Fetch-Dest"].ToString(),
            request.Headers.Accept.ToString(),
            request.Headers["X-Requested-With"].ToString());
        // Reads back the header written just above, which always holds an integer string, so the
        // parse cannot fail here.
        var segundos = int.Parse(httpContext.Response.Headers["Retry-After"].ToString());
        // Both the text and the HTML rejection carry this marker header.
        httpContext.Response.Headers[ReglasSeguridadPortal.CabeceraRechazo] = ReglasSeguridadPortal.ValorCabeceraRechazo;

        // Los consumidores externos reciben texto plano; los navegadores,
        // una página HTML explicativa en lugar de una página en blanco.
        if (esConsumidorExterno)
        {
            httpContext.Response.ContentType = "text/plain; charset=utf-8";
            await httpContext.Response.WriteAsync(
                ReglasSeguridadPortal.Json429(segundos),
                cancellationToken: token);
            return;
        }

        httpContext.Response.ContentType = "text/html; charset=utf-8";
        await httpContext.Response.WriteAsync(
            ReglasSeguridadPortal.Html429(segundos),
            cancellationToken: token);
    }

    /// <summary>
    /// Cookie de autenticación del portal + rutas de redirección si no está
    /// autenticado + CookieSecurePolicy (SameAsRequest en desarrollo, Always
    /// en producción).
    /// Este bloque garantiza: si alguien entra a cualquier URL sin cookie válida, cae a /login y no a un 404.
    /// </summary>
    public static void AgregarAutenticacion(IServiceCollection services, bool esDesarrollo)
    {
        // Antiforgery / CSRF: aunque no hay formularios tradicionales sensibles (adiciones, cambios de contraseña, etc.) todos se hacen por
        // fetch/axios, configurarlo deja el token disponible (IAntiforgery.GetTokens) para que el frontend lo envíe.
        services.AddAntiforgery(o =>
        {
            // The antiforgery cookie is script-inaccessible and never sent on cross-site requests.
            // It is sent over HTTP only when the request itself is HTTP.
            o.Cookie.SecurePolicy = CookieSecurePolicy.SameAsRequest;
            o.Cookie.HttpOnly = true;
            o.Cookie.SameSite = SameSiteMode.Strict;
        });

        services.AddAuthentication(CookieAuthenticationDefaults.AuthenticationScheme)
            .AddCookie(options =>
            {
                options.LoginPath = "/login";
                options.AccessDeniedPath = "/access-denied";
                // Every request still runs OnValidatePrincipal, so a rejected principal ends the
                // session before the 8 hours pass.
                options.ExpireTimeSpan = TimeSpan.FromHours(8);

                options.Cookie.SecurePolicy = esDesarrollo
                    ? CookieSecurePolicy.SameAsRequest
                    : CookieSecurePolicy.Always;
                // Lax sends the session cookie on top-level cross-site navigations but not on
                // cross-site subrequests, unlike the Strict antiforgery cookie.
                options.Cookie.SameSite = SameSiteMode.Lax;
                options.Cookie.HttpOnly = true;
                // Las peticiones automáticas (fetch/XHR) a /api reciben un
                // 401 JSON en lugar de la redirección a /login; el resto se
                // redirige.
                static bool EsSolicitudAutomatica(string requestedWith, string fetchMode) =>
                    string.Equals(requestedWith,
                        "XMLHttpRequest", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(fetchMode,
                        "cors", StringComparison.OrdinalIgnoreCase);
                options.Events.OnRedirectToLogin = ctx =>
                {
                    // Both conditions must hold. A plain browser navigation to /api/x still
                    // redirects to /login, while a fetch to it with Sec-Fetch-Mode "cors" gets the
                    // 401 JSON.
                    if (ctx.Request.Path.StartsWithSegments("/api")
                        && EsSolicitudAutomatica(ctx.Request.Headers["X-Requested-With"].ToString(),
                            ctx.Request.Headers["Sec-Fetch-Mode"].ToString()))
                    {
                        ctx.Response.StatusCode = StatusCodes.Status401Unauthorized;
                        ctx.Response.ContentType = "application/json";
                        return ctx.Response.WriteAsync("{\"ok\":false,\"session\":false,\"mensaje\":\"Tu sesión expiró; inicia sesión de nuevo.\"}");
                    }
                    ctx.Response.Redirect(ctx.RedirectUri);
                    return Task.CompletedTask;
                };
                options.Events.OnRedirectToAccessDenied = ctx =>
                {
                    // Any denied /api path gets a JSON 403, whatever its headers, unlike the login
                    // case, which also inspects headers.
                    if (ctx.Request.Path.StartsWithSegments("/api"))
                    {
                        ctx.Response.StatusCode = StatusCodes.Status403Forbidden;
                        ctx.Response.ContentType = "application/json";
                        return ctx.Response.WriteAsync("{\"ok\":false,\"error\":\"Sesión expirada o sin autorización.\"}");
                    }
                    ctx.Response.Redirect(ctx.RedirectUri);
                    return Task.CompletedTask;
                };
                // Every cookie authentication runs the database recheck, which may reject the
                // principal or renew the cookie with fresh claims.
                options.Events.OnValidatePrincipal = RevalidacionSesion.ValidarAsync;
            });

        // Segundo esquema de autenticación: el token móvil, resuelto por
        // MovilTokenAuthHandler. Como ESQUEMA EXPLÍCITO no altera el
        // esquema por defecto (cookie de ASP.NET): sólo se desafía con
        // este esquema donde [Authorize(AuthenticationSchemes = ...)]
        // lo pide.
        services.AddAuthentication()
            .AddScheme<Microsoft.AspNetCore.Authentication.AuthenticationSchemeOptions, MovilTokenAuthHandler>(
                MovilAuthDefaults.Scheme, null);
    }
}
