/*
 * Where the request's CSP nonce is kept (HttpContext.Items), under the key the start pipeline
 * (Arranque) and ScriptNonceTagHelper use. Written from its caller, the ProductosSDK view.
 */
namespace EnlaceComercialPro;

public static class CspNonceMiddleware
{
    public const string Key = "CspNonce";
}
