/*
 * The name under which a view reads the request's CSP nonce (written from its caller, the
 * precompiled BridgePool view): the pipeline keeps the nonce in HttpContext.Items["CspNonce"].
 */
namespace EnlaceComercialPro.Seguridad;

public static class SecurityHeadersMiddleware
{
    public const string CspNonceKey = EnlaceComercialPro.CspNonceMiddleware.Key;
}
