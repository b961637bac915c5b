/*
 * Reads its mode once, when it is created, so a changed setting applies only when the middleware
 * is built again. For each write request, InvokeAsync checks for a cookie session, asks
 * MotivoAjeno whether the headers point elsewhere, logs the result and then either answers with a
 * JSON 403 or calls the next step. ctx.User and GetEndpoint are filled in only if authentication
 * and routing run before it.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Middleware de mismo origen. Los escritos de una sesión autenticada cuyo Origin o Referer no es el
/// de la app se registran y, en modo "enforce", se rechazan con 403.
/// </summary>
public sealed class MismoOrigenMiddleware
{
    private readonly RequestDelegate _next;
    private readonly ILogger<MismoOrigenMiddleware> _log;
    private readonly string _modo;   // "off" | "log" | "enforce"

    public MismoOrigenMiddleware(RequestDelegate next,
        Microsoft.Extensions.Configuration.IConfiguration cfg, ILogger<MismoOrigenMiddleware> log)
    {
        _next = next;
        _log = log;
        var m = (cfg["Seguridad:MismoOrigen"] ?? "").Trim().ToLowerInvariant();
        // Any other value, including a missing or misspelled one, becomes enforce.
        _modo = m is "off" or "log" ? m : "enforce";
    }

    public Task InvokeAsync(HttpContext ctx)
    {
        // Solo los métodos que cambian algo se revisan; las lecturas pasan siempre.
        if (_modo != "off" && Cambia(ctx.Request.Method))
        {
            // Solo cuenta una sesión autenticada por cookie en un endpoint que no admite anónimos.
            var user = ctx.User;
            // Requests authenticated by any other scheme are never checked; when no endpoint
            // matched, GetEndpoint is null and the request still counts as a session.
            bool sesion = user?.Identity is { IsAuthenticated: true }
                          && string.Equals(user.Identity.AuthenticationType,
                              "ECPSesionManual", StringComparison.Ordinal)
                          && ctx.GetEndpoint()?.Metadata.GetMetadata<
                                Microsoft.AspNetCore.Authorization.IAllowAnonymous>() == null;
            string? motivo = sesion ? MotivoAjeno(ctx.Request) : null;
            if (motivo != null)
            {
                // Both the path and the header value pass through Recortar, which replaces CR and
                // LF so that a header cannot split the log line.
                _log.LogInformation("Mismo origen · no autorizado modo=[{Modo}] [{Metodo}] [{Ruta}] usuario=[{Usuario}] origen=[{Origen}]",
                    _modo, ctx.Request.Method, Recortar(ctx.Request.Path.Value, 300), user!.Identity!.Name, motivo);
                if (_modo == "enforce")
                {
                    ctx.Response.StatusCode = StatusCodes.Status403Forbidden;
                    ctx.Response.ContentType = "application/json";
                    // _next is not called, so the pipeline ends here.
                    return ctx.Response.WriteAsync("{\"ok\":false,\"mensaje\":\"No autorizado.\"}");
                }
            }
        }
        return _next(ctx);
    }

    /// <summary>
    /// GET, HEAD, OPTIONS and other methods are never checked.
    /// </summary>
    private static bool Cambia(string metodo) =>
        HttpMethods.IsPost(metodo) || HttpMethods.IsPut(metodo) || HttpMethods.IsPatch(metodo) || HttpMethods.IsDelete(metodo);

    /// <summary>
    /// Null si el escrito es del mismo origen; si no, describe por qué no lo es para el registro.
    /// Se mira `Origin` y, si falta, `Referer`; si no viene ninguno de los dos no se decide nada.
    /// Del `Referer` se compara el `Host`, no el esquema.
    /// </summary>
    public static string? MotivoAjeno(HttpRequest r)
    {
        // When Origin is present, Referer is ignored. The literal value "null" counts as foreign.
        string? origen = r.Headers.TryGetValue("Origin", out var o) ? o.ToString().Trim() : null;
        if (origen is { Length: > 0 })
            return !origen.Equals("null", StringComparison.OrdinalIgnoreCase)
                   && Uri.TryCreate(origen, UriKind.Absolute, out var uo)
                   && uo.Authority.Equals(r.Host.Value, StringComparison.OrdinalIgnoreCase)
                ? null
                : $"Origin={Recortar(origen, 200)}";

        string? referer = r.Headers.TryGetValue("Referer", out var rf) ? rf.ToString().Trim() : null;
        // With neither header present the request is allowed.
        if (referer is not { Length: > 0 }) return null;

        return Uri.TryCreate(referer, UriKind.Absolute, out var u) && u.Authority.Equals(r.Host.Value, StringComparison.OrdinalIgnoreCase)
            ? null
            : $"Referer={Recortar(referer, 200)}";
    }

    private static string Recortar(string? s, int max)
    {
        s = (s ?? "").Replace((char)13, '_').Replace((char)10, '_');
        // Cuts the text to max characters after the line breaks are replaced.
        return s.Length > max ? s[..max] : s;
    }
}
