/*
 * Keys of HttpContext.Items, under the names the views read them. Written from its caller, the
 * AdminCompras view; the nonce key is the one CspNonceMiddleware.Key names.
 */
namespace EnlaceComercialPro.Infrastructure;

public static class HttpContextKeys
{
    public const string CspNonce = CspNonceMiddleware.Key;
}
