/*
 * Wraps the rest of the pipeline; on any exception, appends local time, request path and full
 * exception text to a crash log, then rethrows.
 */
using Microsoft.AspNetCore.Http;
using System;
using System.IO;
using System.Threading.Tasks;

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
            // A failed log write is swallowed so the original exception still propagates.
            try
            {
                File.AppendAllText("C:\\ProgramData\\EnlaceComercialPro_Data\\logs\\full_crash.txt", $"[{DateTime.Now}] {context.Request.Path} - {ex.ToString()}\n\n");
            }
            catch {}
            // Bare throw keeps the original stack trace.
            throw;
        }
    }
}
