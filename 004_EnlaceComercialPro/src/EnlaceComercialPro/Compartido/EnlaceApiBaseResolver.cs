/*
 * Base URL of the Enlace SDK REST service that the older FacturasSDKController.ImportarLote.cs (preview, batch
 * import, progress) calls, written from that caller: the bridge URL the program's settings give
 * (enlace_bridge_url, as BridgeHttpClientFactory reads it), without a trailing slash.
 */
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.ApiClient;

public static class EnlaceApiBaseResolver
{
    public static string GetApiBase(IConfiguration configuration)
        => (configuration["enlace_bridge_url"] ?? "http://localhost:5052").TrimEnd('/');
}
