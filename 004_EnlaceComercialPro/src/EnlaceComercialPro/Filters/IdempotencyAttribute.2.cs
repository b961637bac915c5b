using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Extensions.Caching.Memory;
using System.Security.Cryptography;

namespace EnlaceComercialPro.Filters;

/// <summary>
/// Filter de idempotencia para endpoints POST/PUT/PATCH.
/// El cliente envía header `Idempotency-Key: <uuid>`. Si el mismo Key + mismo User
/// + mismo Endpoint llegan dentro de la ventana TTL, se devuelve la respuesta cacheada
/// sin re-ejecutar la acción.
/// Cache in-memory (single-instance).
/// </summary>
[AttributeUsage(AttributeTargets.Method, AllowMultiple = false)]
public class IdempotencyAttribute : Attribute, IAsyncActionFilter
{
    private const string HeaderName = "Idempotency-Key";
    private static readonly TimeSpan TTL = TimeSpan.FromMinutes(5);

    private record CachedResponse(int StatusCode, string? Body, string? ContentType);

    public async Task OnActionExecutionAsync(ActionExecutingContext context, ActionExecutionDelegate next)
    {
        // Services are resolved from the request because attribute instances are not built by
        // dependency injection.
        var cache = context.HttpContext.RequestServices.GetService(typeof(IMemoryCache)) as IMemoryCache;
        var logger = context.HttpContext.RequestServices.GetService(typeof(ILogger<IdempotencyAttribute>)) as ILogger<IdempotencyAttribute>;
        // Without a registered IMemoryCache, the action just runs every time.
        if (cache == null) { await next(); return; }  // si no hay cache registrado, no aplica

        var idemKey = context.HttpContext.Request.Headers.TryGetValue(HeaderName, out var v)
            ? v.ToString()
            : "";
        // Sin Idempotency-Key: ejecutar normal (compat hacia atrás)
        if (string.IsNullOrWhiteSpace(idemKey)) { await next(); return; }
        // Validar tamaño del Key (evitar cache poisoning con keys enormes)
        if (idemKey.Length > 128)
        {
            context.Result = new BadRequestObjectResult(new { error = "Idempotency-Key invalida (max 128 chars)" });
            return;
        }

        // Identidad del caller (user + endpoint + key)
        var userId = context.HttpContext.User?.Claims?.FirstOrDefault(c => c.Type == "UserId")?.Value ?? "anon";
        // Path.Value excludes the query string. Callers without a UserId claim all share "anon" in
        // the key.
        var endpoint = context.HttpContext.Request.Path.Value ?? "";
        var compositeKey = $"idem:{userId}:{endpoint}:{idemKey}";

        // A replay returns before the action runs. Only the status, body and content type are
        // restored, not the original headers.
        if (cache.TryGetValue(compositeKey, out CachedResponse? cached) && cached != null)
        {
            logger?.LogInformation("[Idempotency HIT] User={U} Endpoint={E} Key={K}",
                userId, endpoint, idemKey);
            // Devolver la respuesta cacheada
            context.HttpContext.Response.Headers.Append("X-Idempotency-Replay", "true");
            context.Result = new ContentResult
            {
                StatusCode = cached.StatusCode,
                Content = cached.Body,
                ContentType = cached.ContentType ?? "application/json"
            };
            return;
        }

        // No hay cache: ejecutar la acción
        var resultContext = await next();

        // Solo cachear respuestas exitosas (2xx). Errores se vuelven a evaluar.
        if (resultContext.Exception != null) return; // excepciones no cachean
        // The entry is written only after the action finishes, so two concurrent requests with the
        // same key both run.
        string? body = "";
        int statusCode = 200;
        string? contentType = "application/json";

        switch (resultContext.Result)
        {
            case ObjectResult obj:
                // A null status code on the result counts as 200.
                statusCode = obj.StatusCode ?? 200;
                body = System.Text.Json.JsonSerializer.Serialize(obj.Value);
                break;
            case ContentResult content:
                statusCode = content.StatusCode ?? 200;
                body = content.Content ?? "";
                contentType = content.ContentType ?? "text/plain";
                break;
            case JsonResult json:
                statusCode = json.StatusCode ?? 200;
                body = System.Text.Json.JsonSerializer.Serialize(json.Value);
                break;
            default:
                // Other result types, such as files or bare status codes, are never cached, so
                // repeats run the action again.
                return; // no cachear otros result types
        }

        // Only 2xx is stored, so a failed attempt can be retried with the same key. An entry
        // cached at minute 0 replays until minute 5.
        if (statusCode >= 200 && statusCode < 300)
        {
            cache.Set(compositeKey, new CachedResponse(statusCode, body, contentType), TTL);
            logger?.LogInformation("[Idempotency CACHE] User={U} Endpoint={E} Key={K} Status={S}",
                userId, endpoint, idemKey, statusCode);
        }
    }
}
