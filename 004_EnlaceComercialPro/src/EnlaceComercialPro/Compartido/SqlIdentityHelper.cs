/*
 * SqlIdentityHelper.EnsureSecurityContextSelfHeal, written from its callers (ComprasFlujoController.CfdisPendientes.cs:
 * the first step of the pending-CFDI list, the open-orders list and the dashboard). The
 * database connection of those actions carries no per-user context in this program, so the step only
 * checks that the request has an authenticated user and logs the action when it has none.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services;

public static class SqlIdentityHelper
{
    public static void EnsureSecurityContextSelfHeal(HttpContext? ctx, ILogger logger, string accion)
    {
        if (ctx?.User?.Identity?.IsAuthenticated == true) return;
        logger.LogWarning("{Accion}: petición sin usuario autenticado", accion);
    }
}
