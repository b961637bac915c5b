/*
 * The client address the public knowledge base records with views and votes (written from its
 * caller): the connection's remote address, which the pipeline's forwarded-headers step has already
 * set from the proxy headers.
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Soporte;

public static class CentralApiServicio
{
    public static string? ObtenerIpReal(HttpContext ctx) => ctx.Connection.RemoteIpAddress?.ToString();
}
