/*
 * The name under which the public pages read the request's CSP nonce (written from its caller,
 * web-to-lead): the pipeline keeps the nonce in HttpContext.Items under CspNonceMiddleware.Key.
 */
namespace EnlaceComercialPro.Endpoints;

public static class CorsExtension
{
    public const string CspNonceKey = EnlaceComercialPro.CspNonceMiddleware.Key;
}
