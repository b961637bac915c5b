/*
 * The request item under which a caller names the company whose connection a request should use
 * (the Mercado Pago webhook sets it from its query string). Written from its caller.
 */
namespace EnlaceComercialPro.Middleware;

public static class EmpresaOverrideMiddleware
{
    public const string ContextItemKey = "EmpresaOverride";
}
