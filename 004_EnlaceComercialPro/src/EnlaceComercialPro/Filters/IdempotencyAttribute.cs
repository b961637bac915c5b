/*
 * Replays a stored successful response when the same user sends the same Idempotency-Key to the
 * same path with the same serialized action arguments within five minutes. A composite cache key
 * is checked in the memory cache first. On a miss, the key is claimed in a static in-flight set,
 * so a concurrent duplicate gets 409. The action then runs, the claim is released, and only 2xx
 * object, JSON or content results are stored. Both the cache and the in-flight set are shared by
 * every request in the process.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Extensions.Caching.Memory;
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text.Json;

namespace EnlaceComercialPro.Filters
{
    /// <summary>
    /// Idempotencia best-effort para endpoints de mutación.
    ///
    /// El cliente manda header "Idempotency-Key"; si el mismo
    /// (usuario, path, key, hash del body) se repite dentro del TTL, sirve la
    /// respuesta cacheada en lugar de re-ejecutar la acción.
    ///
    /// Best-effort: cache en memoria del proceso; no sobrevive restart ni comparte
    /// entre instancias.
    ///
    /// Si el header no viene, se ejecuta normal sin cache.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = false)]
    public class IdempotencyAttribute : Attribute, IAsyncActionFilter
    {
        private const string HeaderName = "Idempotency-Key";
        /// <summary>
        /// Passed to cache.Set as an absolute expiration measured from the store time, so a replay
        /// is possible for up to five minutes after the first success, and later hits never extend
        /// that.
        /// </summary>
        private static readonly TimeSpan TTL = TimeSpan.FromMinutes(5);

        // Lock per (usuario, path, key, bodyHash) para evitar race: dos requests
        // concurrentes con mismo key no ejecutan dos veces.
        private static readonly ConcurrentDictionary<string, byte> _enCurso = new();

        public async Task OnActionExecutionAsync(ActionExecutingContext context, ActionExecutionDelegate next)
        {
            // Resolved per request; without a registered IMemoryCache the action runs with no
            // idempotency or concurrency check at all.
            var cache = context.HttpContext.RequestServices.GetService(typeof(IMemoryCache)) as IMemoryCache;
            var log = context.HttpContext.RequestServices.GetService(typeof(ILogger<IdempotencyAttribute>)) as ILogger<IdempotencyAttribute>;

            // Si no hay cache, ejecutar normal (failsafe).
            if (cache == null)
            {
                await next();
                return;
            }

            // Several header values are joined into one string by StringValues.ToString, so they
            // act as a single key.
            var key = context.HttpContext.Request.Headers.TryGetValue(HeaderName, out var val)
                ? val.ToString()
                : "";

            // Sin cliente que mande el header: ejecutar normal sin idempotencia (compat).
            if (string.IsNullOrWhiteSpace(key))
            {
                await next();
                return;
            }

            // Rechazar claves de largo absurdo (potencial cache poisoning con clave super larga).
            if (key.Length > 100)
            {
                // Keys longer than 100 characters get a 400 and the action never runs; exactly 100
                // is accepted.
                context.Result = new BadRequestObjectResult(new { error = "Idempotency-Key inválido." });
                return;
            }

            // Callers with no "Usuario" claim all share the "anon" segment of the key.
            var usuario = context.HttpContext.User?.Claims?.FirstOrDefault(c => c.Type == "Usuario")?.Value ?? "anon";
            var path = context.HttpContext.Request.Path.Value ?? "";
            // Hash del body (ActionArguments serializado): evita que un cliente reuse el
            // mismo key con un payload diferente para "secuestrar" la respuesta cacheada.
            string bodyHash = "";
            try
            {
                // ActionArguments maps parameter names to bound values; its JSON is hashed to a
                // 64-character hex SHA-256. If serialization throws, bodyHash stays empty and the
                // key ends in "::".
                var bodyJson = JsonSerializer.Serialize(context.ActionArguments);
                using var sha = SHA256.Create();
                bodyHash = Convert.ToHexString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(bodyJson)));
            }
            catch { /* si no se puede serializar, key sin hash de body — degradación */ }
            // Example: user "ana", path "/Ventas/Save", key "k1" and hash H give
            // "idemp::ana::/Ventas/Save::k1::H".
            var fullKey = $"idemp::{usuario}::{path}::{key}::{bodyHash}";

            // Hit: devolver respuesta cacheada sin re-ejecutar.
            if (cache.TryGetValue(fullKey, out CachedResponse? cached) && cached != null)
            {
                log?.LogInformation(
                    "[IDEMP] Hit usuario={U} path={P} key={K}",
                    usuario, path, key);
                context.HttpContext.Response.Headers["Idempotent-Replay"] = "true";
                context.Result = new ContentResult
                {
                    StatusCode = cached.StatusCode,
                    Content = cached.Body,
                    ContentType = cached.ContentType ?? "application/json"
                };
                return;
            }

            // Concurrencia: ya hay otra invocación en curso con este key.
            if (!_enCurso.TryAdd(fullKey, 0))
            {
                // The cache check runs first, so a duplicate arriving after the first call has
                // stored its result gets the replay rather than this 409.
                context.Result = new ConflictObjectResult(new
                {
                    success = false,
                    ok = false,
                    message = "Hay otra ejecución en curso para esta clave de idempotencia. Reintentá en breve.",
                    error = "Hay otra ejecución en curso para esta clave de idempotencia. Reintentá en breve."
                });
                return;
            }

            ActionExecutedContext resultado;
            try
            {
                // The finally block releases the claim even when the pipeline throws; otherwise
                // the key would stay blocked with 409 until restart.
                resultado = await next();
            }
            finally
            {
                _enCurso.TryRemove(fullKey, out _);
            }

            // Solo cachear respuestas exitosas. Errores no se cachean: si el cliente
            // recibió 500, al reintentar debe poder reprocesar.
            if (resultado.Exception != null)
                return;

            string bodyStr = "";
            int statusCode = 200;
            string contentType = "application/json";

            // Only these three result kinds are captured. A null StatusCode counts as 200, and
            // only ContentResult keeps its own content type (defaulting to text/plain); the others
            // are recorded as application/json.
            switch (resultado.Result)
            {
                case ObjectResult o:
                    statusCode = o.StatusCode ?? 200;
                    bodyStr = JsonSerializer.Serialize(o.Value);
                    break;
                case ContentResult c:
                    statusCode = c.StatusCode ?? 200;
                    bodyStr = c.Content ?? "";
                    contentType = c.ContentType ?? "text/plain";
                    break;
                case JsonResult j:
                    statusCode = j.StatusCode ?? 200;
                    bodyStr = JsonSerializer.Serialize(j.Value);
                    break;
                default:
                    // ViewResult, redirects, etc: no cacheamos.
                    return;
            }

            // Error statuses such as 400 or 409 from an ObjectResult are not stored, so a retry
            // runs the action again.
            if (statusCode >= 200 && statusCode < 300)
            {
                cache.Set(fullKey, new CachedResponse(statusCode, bodyStr, contentType), TTL);
                log?.LogInformation(
                    "[IDEMP] Stored usuario={U} path={P} key={K} status={S}",
                    usuario, path, key, statusCode);
            }
        }

        private record CachedResponse(int StatusCode, string Body, string ContentType);
    }
}
