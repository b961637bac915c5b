/*
 * The request's company as the bridge factory reads it (BridgeHttpClientFactory): the tenant that
 * EmpresaCookieMiddleware leaves in HttpContext.Items, and whether the caller is signed in.
 * Written from its callers.
 */
namespace EnlaceComercialPro.Services;

public static class TenantBridgeMiddleware
{
    public static string? GetEmpresaId(HttpContext ctx) => ctx.GetEmpresaId();

    public static bool IsAuthenticatedUser(HttpContext? ctx) => ctx?.User?.Identity?.IsAuthenticated == true;
}
