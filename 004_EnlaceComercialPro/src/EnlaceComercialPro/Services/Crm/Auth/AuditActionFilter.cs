using Dapper;
using EnlaceComercialPro.Services.Crm;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;

namespace EnlaceComercialPro.Services.Crm.Auth;

/// <summary>
/// <b>Auditoría universal de acciones de escritura</b> (POST/PUT/DELETE/PATCH) sobre controladores CRM.
/// Captura: usuario, controller/action, método HTTP, ruta, IP.
/// Se inserta en LogAuditoria. Falla silenciosamente para no romper la acción del usuario si
/// también falla la BD de log (aplica el principio: la auditoría no puede tumbar el negocio).
/// </summary>
public class AuditActionFilter : IAsyncActionFilter
{
    private readonly ICrmDbContext _db;
    private readonly ILogger<AuditActionFilter> _logger;

    public AuditActionFilter(ICrmDbContext db, ILogger<AuditActionFilter> logger)
    {
        _db = db;
        _logger = logger;
    }

    public async Task OnActionExecutionAsync(ActionExecutingContext context, ActionExecutionDelegate next)
    {
        var executedContext = await next();

        // Solo auditoriar métodos de escritura.
        string method = (context.HttpContext.Request.Method ?? "").ToUpperInvariant();
        if (method != "POST" && method != "PUT" && method != "DELETE" && method != "PATCH") return;

        try
        {
            string usuario = context.HttpContext.User?.Identity?.Name ?? "anonimo";
            string ip = context.HttpContext.Connection.RemoteIpAddress?.ToString() ?? "";
            string controller = context.RouteData.Values["controller"]?.ToString() ?? "?";
            string action = context.RouteData.Values["action"]?.ToString() ?? "?";
            int status = context.HttpContext.Response.StatusCode;

            string detalle = $"{method} {context.HttpContext.Request.Path}{context.HttpContext.Request.QueryString} → {status}";
            string acciones = (controller + "." + action).ToUpperInvariant();
            if (executedContext.Exception != null)
                detalle += $" | EXCEPTION: {executedContext.Exception.Message}";

            using var cn = _db.OpenConnection();
            await cn.ExecuteAsync(
                @"INSERT INTO LogAuditoria (Usuario, Accion, Detalle, IP)
                  VALUES (@u, @a, @d, @ip)",
                new { u = usuario, a = acciones, d = detalle, ip = ip });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "[Audit] Error silenciado registrando auditoría");
        }
    }
}
