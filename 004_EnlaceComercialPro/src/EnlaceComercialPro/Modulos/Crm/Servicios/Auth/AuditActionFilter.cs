/*
 * Writes one row to crm.Auditoria for each controller action invoked with POST, PUT, PATCH or
 * DELETE, only after the action has run. Actions whose endpoint metadata carries
 * SinAuditoriaCrmAttribute are skipped. Any failure while building or inserting the row is caught
 * and logged as a warning, so auditing never changes the response.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.AspNetCore.Mvc.Infrastructure;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>
/// Audit filter — registra las acciones POST/PUT/PATCH/DELETE del Quick CRM en la bitácora de auditoría.
/// No filtra por dueño: la bitácora registra a TODOS los que hacen cambios
/// (manager y vendedor) para que el manager pueda auditar lo que hace cada uno.
///
/// GETs se omiten para evitar ruido.
/// Acciones marcadas con [SinAuditoriaCrm] también se omiten.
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

    internal static bool EsSinAuditoria(ActionDescriptor accion)
        => accion.EndpointMetadata?.Any(m => m is SinAuditoriaCrmAttribute) == true;

    public async Task OnActionExecutionAsync(ActionExecutingContext context, ActionExecutionDelegate next)
    {
        // Runs the action and the rest of the pipeline first; the checks below only decide whether
        // to record, so GETs and skipped actions still execute normally.
        var nextResult = await next();

        if (context.ActionDescriptor is not ControllerActionDescriptor) return;
        if (EsSinAuditoria(context.ActionDescriptor)) return;

        var method = (context.HttpContext.Request.Method ?? "").ToUpperInvariant();
        if (method != "POST" && method != "PUT" && method != "PATCH" && method != "DELETE") return;

        try
        {
            var usuario = context.HttpContext.User?.Identity?.Name ?? "(anon)";
            var ip = context.HttpContext.Connection.RemoteIpAddress?.ToString() ?? "";
            var controller = (string?)context.RouteData.Values["controller"] ?? "";
            var action = (string?)context.RouteData.Values["action"] ?? "";
            var status = (nextResult.Result as IStatusCodeActionResult)?.StatusCode
                         ?? context.HttpContext.Response.StatusCode;

            var accion = $"{controller}/{action}".ToUpperInvariant();
            // For example, a POST to /crm/prospectos?id=7 with status 200 gives "POST
            // /crm/prospectos?id=7 → 200"; QueryString already carries its leading "?" when
            // present.
            var detalle = $"{method} {context.HttpContext.Request.Path}{context.HttpContext.Request.QueryString} → {status}";
            // Only the message is appended; the exception is not marked handled here, so it still
            // propagates after the row is written.
            if (nextResult.Exception is not null)
                detalle += $" · Error: {nextResult.Exception.Message}";

            using var conn = _db.OpenConnection();
            await conn.ExecuteAsync(
                @"INSERT INTO crm.Auditoria (Usuario, Accion, Descripcion, FechaAccion, IpAddress)
                  VALUES (@u, @a, @d, SYSUTCDATETIME(), @ip)",
                new { u = usuario, a = accion, d = detalle, ip });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "AuditActionFilter falló (no afecta respuesta)");
        }
    }
}
