/*
 * MVC exception filter that logs each unhandled exception with a correlation id, HTTP method, path
 * and user name, then replaces the action result. When a SQL connection failure appears anywhere
 * in the exception chain, it returns 503: an HTML panel with retry links for plain browser
 * requests, or a JSON-style object for API and AJAX callers. Every other exception maps by type to
 * a status code and a fixed Spanish message. In Development the body also carries exception
 * details. Setting ExceptionHandled marks the exception as handled for the framework.
 */
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Data.SqlClient;


namespace EnlaceComercialPro.Filters;

/// <summary>
/// Captura TODAS las excepciones no manejadas en controllers MVC y API
/// Separa detección de fallos de conexión a tenant con diagnóstico útil.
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
        // An earlier filter already handled this exception, so its result is kept untouched.
        if (context.ExceptionHandled) return;

        var ex = context.Exception;
        // The correlation id is the local time down to milliseconds, so two failures in the same
        // millisecond share an id.
        var correlationId = DateTime.Now.ToString("yyyyMMddHHmmssfff");
        var path = context.HttpContext.Request.Path.Value ?? "";
        var metodo = context.HttpContext.Request.Method;
        var usuario = context.HttpContext.User?.Identity?.Name ?? "anon";

        _logger.LogError(ex,
            "[ERR-{CorrelationId}] {Method} {Path} usuario={Usuario} tipo={Type} msg={Msg}",
            correlationId, metodo, path, usuario, ex.GetType().Name, ex.Message);

        // Detección dedicada de fallos de tenant / SQL
        if (EsFallaConexionTenant(ex))
        {
            // If no ICompanyContext is registered, or EmpresaActual is null, the company falls
            // back to an empty string.
            var empresa = (context.HttpContext.RequestServices.GetService(typeof(ICompanyContext)) as ICompanyContext)?.EmpresaActual ?? "";
            // An empty company shows as default; any other value appears in quotes, e.g. 'demo' in
            // the message.
            var empresaActual = string.IsNullOrWhiteSpace(empresa) ? "default" : $"'{empresa}'";
            var mensaje = $"No se pudo conectar a la base de datos ({empresaActual}).";

            // Any Accept header containing application/json, in any case, counts as an API caller;
            // any non-empty X-Requested-With header counts as AJAX.
            var isApi = context.HttpContext.Request.Headers["Accept"].ToString().Contains("application/json", StringComparison.OrdinalIgnoreCase);
            var isAjax = !string.IsNullOrEmpty(context.HttpContext.Request.Headers["X-Requested-With"].ToString());

            if (!isApi && !isAjax)
            {
                // Respuesta HTML con enlaces para reintentar
                var tenantClean = (empresa ?? "").Trim().ToLowerInvariant();
                // The retry link goes to the trimmed, lower-cased tenant path, e.g. " Demo "
                // becomes "/demo"; an empty tenant gives "/default".
                var btnLogin = "/" + (tenantClean.Length > 0 ? tenantClean : "default");
                var html = $"<div style=\"padding:20px;background:#2a1020;color:#ff99aa;border-radius:6px;font-family:sans-serif\">" +
                           $"<b>No se pudo conectar a la BD</b>.<br>" +
                           $"<a href=\"{btnLogin}\" style=\"color:#a371f7\">Reintentar login</a> · " +
                           $"<a href=\"javascript:location.reload()\" style=\"color:#a371f7\">Recargar</a>" +
                           $"<br><small style=\"opacity:.6;margin-top:10px;display:block;font-family:monospace\">CorrelationId: {correlationId}</small>" +
                           $"</div>";
                context.Result = new ContentResult { Content = html, ContentType = "text/html; charset=utf-8", StatusCode = 503 };
            }
            else
            {
                // For tenant failures, Development adds the exception type and message but not the
                // stack trace.
                var payload = _env.IsDevelopment()
                    ? new { error = mensaje, tipo = "TenantConnection", empresa, correlationId, debug = new { type = ex.GetType().FullName, message = ex.Message } }
                    : (object)new { error = mensaje, tipo = "TenantConnection", empresa, correlationId };
                context.Result = new ObjectResult(payload) { StatusCode = 503 };
            }
            // The return skips the generic type-to-status mapping below.
            context.ExceptionHandled = true;
            return;
        }

        // Otros errores (no de tenant): respuesta según tipo
        int statusCode = ex switch
        {
            UnauthorizedAccessException => 403,
            ArgumentException or FormatException => 400,
            TimeoutException => 504,
            OperationCanceledException => 499,
            _ => 500
        };

        // The arms follow the same order as the status switch, and type patterns also match
        // subclasses. For example, ArgumentNullException gets 400 with the data-error message, and
        // TaskCanceledException gets 499.
        var message = ex switch
        {
            UnauthorizedAccessException => "No tienes permisos para esta operación.",
            ArgumentException or FormatException => "Error en los datos enviados. Verifica los campos.",
            TimeoutException => "El servidor tardó demasiado en responder. Intenta de nuevo.",
            OperationCanceledException => "La operación fue cancelada.",
            _ => "Ocurrió un error inesperado. Contacta a soporte técnico."
        };

        object body;
        // Only Development exposes the full type name, message and stack trace. Other environments
        // get just the friendly message and the correlation id.
        if (_env.IsDevelopment())
        {
            body = new { error = message, correlationId, debug = new { type = ex.GetType().FullName, message = ex.Message, stack = ex.StackTrace } };
        }
        else
        {
            body = new { error = message, correlationId };
        }
        context.Result = new ObjectResult(body) { StatusCode = statusCode };
        context.ExceptionHandled = true;
    }

    /// <summary>
    /// Detecta si la excepción proviene de un fallo de conexión/recurso a SQL Server (tenant inalcanzable, DB caída, etc).
    /// </summary>
    private static bool EsFallaConexionTenant(Exception ex)
    {
        // Recorrer InnerException por si la SqlException viene envuelta
        Exception? cur = ex;
        while (cur != null)
        {
            // The outer exception and each inner one are checked in turn, so a SqlException
            // wrapped inside another exception is still found.
            if (cur is SqlException sql)
            {
                // Severity 20-24 = "can't be recovered" do NOT retry (connection-level errors)
                // Number: -2 timeout, 2/10928/20060/40613 = connection failures
                if (sql.Class >= 20) return true;
                // A SqlException with Class below 20 and a number not listed here does not end the
                // walk; its inner exceptions are still examined.
                if (sql.Number is -2 or 2 or 10928 or 20060 or 40613 or 4060 or 18456) return true;
            }
            cur = cur.InnerException;
        }
        return false;
    }
}
