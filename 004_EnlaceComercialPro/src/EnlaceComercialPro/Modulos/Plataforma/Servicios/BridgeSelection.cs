/*
 * The bridge (company of the pool) bound to the request, as TenantBridgeMiddleware resolves it.
 * Written from its caller, NominaCompanyContext.
 */
using Microsoft.AspNetCore.Http;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class BridgeSelection
{
    public static string? GetSelectedBridge(HttpContext ctx) => TenantBridgeMiddleware.GetEmpresaId(ctx);
}
