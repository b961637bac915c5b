/*
 * The request details the product audit log (Inventarios BitacoraProducto) stores: the client IP,
 * through the program's own resolver (ClientIp). Written from its caller.
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceSuite.Shared.Parametros.Bitacora;

public static class BitacoraContext
{
    public static string GetIp(HttpContext? ctx) => EnlaceComercialPro.Services.ClientIp.Resolve(ctx);
}
