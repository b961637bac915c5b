/*
 * Authorization of the calls to the Enlace SDK REST service (older FacturasSDKController.ImportarLote.cs), written
 * from that caller: the bridge API key the program's settings give (enlace_bridge_api_key, as
 * BridgeHttpClientFactory reads it) as a bearer token; nothing is added when none is set.
 */
using System.Net.Http.Headers;
using EnlaceComercialPro.Services.Maestra;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.ApiClient;

public static class SdkBearer
{
    public static void Apply(HttpClient http)
    {
        var cfg = BaseMaestra.Config;
        var clave = cfg?.GetConnectionString("enlace_bridge_api_key");
        if (string.IsNullOrWhiteSpace(clave)) clave = cfg?["enlace_bridge_api_key"];
        if (!string.IsNullOrWhiteSpace(clave))
            http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", clave);
    }
}
