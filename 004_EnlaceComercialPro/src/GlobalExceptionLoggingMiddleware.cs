/*
 * Appends any exception escaping later handlers to a relative log file, with local time and
 * request path, then rethrows it.
 */
using Microsoft.AspNetCore.Http;

public class GlobalExceptionLoggingMiddleware
{
    private readonly RequestDelegate _next;

    public GlobalExceptionLoggingMiddleware(RequestDelegate next)
    {
        _next = next;
    }

    public async Task InvokeAsync(HttpContext context)
    {
        try
        {
            await _next(context);
        }
        catch (Exception ex)
        {
            try
            {
                var log = "error-log.txt";
                File.AppendAllText(log, $"[{DateTime.Now}] 500 en {context.Request.Path}: {ex}\n");
            }
            catch { }
            // A bare throw keeps the original stack trace, and a failed log write is swallowed so
            // it cannot replace this exception.
            throw;
        }
    }
}
