/*
 * Serves catalog data two ways: one endpoint relays the bridge's JSON, answering non-success
 * statuses with 502 and exceptions with a logged 500; the other returns cached catalog JSON,
 * passing CargarJsonDesdeEnlaceAsync as the loader.
 */
using System.Text.Json;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        [HttpGet("catalogos-bridge")]
        public async Task<IActionResult> GetCatalogosBridge()
        {
            try
            {
                using var client = _bridgeFactory.Create(null);
                // A request exceeding ten seconds throws, so the catch below answers it with 500
                // rather than 502.
                client.Timeout = TimeSpan.FromSeconds(10);

                var response = await client.GetAsync("BRIDGE_CATALOGOS_ENDPOINT");
                if (!response.IsSuccessStatusCode)
                    return StatusCode(502, new { success = false, mensaje = "BRIDGE_ERROR_MESSAGE" });

                string json = await response.Content.ReadAsStringAsync();
                // The body is never parsed, so the bridge's JSON reaches the caller unchanged.
                return Content(json, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "BRIDGE_LOG_MESSAGE");
                return StatusCode(500, new { success = false, mensaje = "INTERNAL_ERROR_MESSAGE" });
            }
        }

        [HttpGet("catalogos")]
        public async Task<IActionResult> GetCatalogos()
        {
            string? cachedJson = await GetCatalogoJsonCacheadoAsync(CatalogoCacheKey, 
                async () => await CargarJsonDesdeEnlaceAsync());
            
            // Null or empty cache results become an empty JSON array, not an error.
            if (string.IsNullOrEmpty(cachedJson)) return Ok(new object[] { });
            return Content(cachedJson, "application/json");
        }
    }
}
