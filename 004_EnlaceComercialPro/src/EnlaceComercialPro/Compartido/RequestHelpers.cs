/*
 * The caller's address for audit rows (FacturasSDKController.GenerarPolizas.cs), written from that caller: the
 * connection's remote IP; null outside a request or when unknown.
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Helpers;

public static class RequestHelpers
{
    public static string? GetClientIp(HttpContext? ctx) => ctx?.Connection.RemoteIpAddress?.ToString();
}
