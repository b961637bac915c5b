/*
 * Adds a pipeline step that runs the rest of the request and turns an escaping
 * NominaEnMantenimientoException into a 503 notice. The notice is JSON for /api paths or JSON
 * Accept headers, and "NOMINAEM|"-prefixed plain text otherwise, so clients can tell maintenance
 * apart from other failures.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Una base de nómina en ventana de mantenimiento NO responde 503 a secas: entra un aviso con la hora
/// aproximada de fin, en JSON para la API y en texto para lo demás. Así el front distingue "venga más
/// tarde" de "se cayó" en cualquier página que lea la base, sin código por cada llamada.
/// </summary>
public static class NominaMantenimientoMiddleware
{
    public static void UseNominaMantenimiento(this IApplicationBuilder app)
    {
        // It only catches exceptions from components registered after it, so it must be added
        // before anything that asks NominaConnection for a connection.
        app.Use(async (ctx, next) =>
        {
            try
            {
                await next();
            }
            catch (NominaEnMantenimientoException ex)
            {
                // The window is looked up again when the exception is caught. If it has expired in
                // between, Estado returns null and the message carries no time.
                await ResponderMantenimiento(ctx, NominaMantenimiento.Estado(ex.Db)?.Hasta);
            }
        });
    }

    private static async Task ResponderMantenimiento(HttpContext ctx, DateTime? hasta)
    {
        // For example, Hasta at 14:35 gives " (aprox. 14:35)". With no window, the suffix is
        // empty.
        var hastaTxt = hasta.HasValue ? $" (aprox. {hasta.Value:HH:mm})" : "";
        var msg = "La nómina está al día de otra empresa. En breve estará disponible" + hastaTxt + ".";
        ctx.Response.StatusCode = StatusCodes.Status503ServiceUnavailable;
        // The header is in seconds and fixed at two minutes, whatever the window's real end.
        ctx.Response.Headers["Retry-After"] = "120";

        var p = ctx.Request.Path.Value ?? "";
        var pideJson = p.StartsWith("/api", StringComparison.OrdinalIgnoreCase)
            || ctx.Request.Headers.Accept.ToString().Contains("application/json", StringComparison.OrdinalIgnoreCase);

        if (pideJson)
        {
            ctx.Response.ContentType = "application/json; charset=utf-8";
            await ctx.Response.WriteAsync(JsonSerializer.Serialize(new { mantenimiento = true, mensaje = msg }));
        }
        else
        {
            ctx.Response.ContentType = "text/plain; charset=utf-8";
            await ctx.Response.WriteAsync($"NOMINAEM|{msg}");
        }
    }
}
