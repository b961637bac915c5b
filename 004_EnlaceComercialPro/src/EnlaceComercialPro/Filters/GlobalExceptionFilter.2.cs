using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;

namespace EnlaceComercialPro.Filters;

/// <summary>
/// Filter global de excepciones no atrapadas en controllers (API attribute-routed).
/// Devuelve JSON sanitizado en produccion y detalle completo en development.
/// Hace log estructurado con correlation Id y user para diagnostico.
/// </summary>
public class GlobalExceptionFilter : IExceptionFilter
{
    private readonly ILogger<GlobalExceptionFilter> _logger;
    private readonly IWebHostEnvironment _env;

    public GlobalExceptionFilter(ILogger<GlobalExceptionFilter> logger, IWebHostEnvironment env)
    {
        _logger = logger;
        _env = env;
    }

    public void OnException(ExceptionContext context)
    {
        // If an earlier filter already handled the exception, its result is left untouched.
        if (context.ExceptionHandled) return;

        var ex = context.Exception;
        // The first 12 hex digits of a "N"-format GUID. The same id goes into the log and the
        // reply, so a report can be matched to the log entry.
        var correlationId = Guid.NewGuid().ToString("N").Substring(0, 12);
        var path = context.HttpContext.Request.Path.Value ?? "";
        var method = context.HttpContext.Request.Method;
        var user = context.HttpContext.User?.Identity?.Name ?? "(anon)";

        _logger.LogError(ex,
            "[ERR {Cid}] {Method} {Path} | user={User} | ExType={Type} | Msg={Msg}",
            correlationId, method, path, user, ex.GetType().Name, ex.Message);

        // Mapear exception a status code semantico
        var statusCode = ex switch
        {
            UnauthorizedAccessException => 403,
            ArgumentException => 400,
            FormatException => 400,
            TimeoutException => 504,
            OperationCanceledException => 499,
            _ => 500
        };

        // Type arms match subclasses too: ArgumentNullException gives 400 and
        // TaskCanceledException gives 499. The message depends only on the status code, so
        // exception text never reaches the client outside development.
        var safeMessage = statusCode switch
        {
            403 => "No autorizado para esta operacion.",
            400 => "Solicitud invalida.",
            504 => "La operacion tardo demasiado. Intente de nuevo.",
            499 => "Operacion cancelada.",
            _ => "Error interno del servidor. Contacte soporte con el codigo de referencia."
        };

        // En desarrollo exponer detalle (que el operador pueda reportar). En prod no.
        var body = _env.IsDevelopment()
            ? (object)new {
                // Development only: adds the full type name, message and stack trace.
                error = safeMessage,
                correlationId,
                detail = new { type = ex.GetType().FullName, message = ex.Message, stack = ex.StackTrace }
            }
            : new {
                error = safeMessage,
                correlationId
            };

        context.Result = new ObjectResult(body) { StatusCode = statusCode };
        // Without this flag the exception would keep propagating despite Result being set.
        context.ExceptionHandled = true;
    }
}
