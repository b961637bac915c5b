using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    // The catalogue cache of the parts that call GetCatalogoJsonCacheadoAsync, written from those
    // callers on the process-wide cache of the JsonYTablas piece.
    public partial class FacturasSDKController
    {
        private const string CatalogoCacheKey = "catalogos-bridge";

        // Catalogue JSON by key: the loader runs only on a miss, and an empty or null answer is not
        // kept, so the next call loads again.
        private async Task<string?> GetCatalogoJsonCacheadoAsync(string clave, Func<Task<string?>> cargar)
        {
            if (_catalogoSatCache.TryGetValue(clave, out var json)) return json;
            json = await cargar();
            if (!string.IsNullOrEmpty(json)) _catalogoSatCache[clave] = json;
            return json;
        }

        // The bridge's catalogues, as GET catalogos-bridge asks for them; null when the bridge fails.
        private async Task<string?> CargarJsonDesdeEnlaceAsync()
        {
            try
            {
                using var client = _bridgeFactory.Create(null);
                client.Timeout = TimeSpan.FromSeconds(10);
                var response = await client.GetAsync("BRIDGE_CATALOGOS_ENDPOINT");
                if (!response.IsSuccessStatusCode) return null;
                return await response.Content.ReadAsStringAsync();
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Catálogos del bridge no disponibles");
                return null;
            }
        }
    }
}
