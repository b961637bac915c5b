/*
 * The name under which a view reads the request's CSP nonce (written from its caller, the
 * precompiled ProductosSDK view): the pipeline keeps the nonce in HttpContext.Items["CspNonce"].
 */
namespace EnlaceComercialPro;

public static class CspNonceMiddleware
{
    public const string Key = "CspNonce";
}
