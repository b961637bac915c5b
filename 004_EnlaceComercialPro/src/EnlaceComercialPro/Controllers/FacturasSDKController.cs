using Dapper;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// API de gestión de facturas (comercial) a través del SDK Bridge.
    /// Solo Admin / SuperAdmin / Administrador.
    /// </summary>
    [ApiController]
    [Route("api/facturas-sdk")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [EnlaceComercialPro.Filters.RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    public partial class FacturasSDKController : ControllerBase
    {
        private readonly IConnectionStringAccessor _connectionStringAccessor;
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
        private readonly Microsoft.Extensions.Logging.ILogger<FacturasSDKController> _logger;
        private readonly long _empresaId;
        private readonly SchemaCacheService _schemaCache;

        /// <summary>
        /// Catálogos SAT masivos (clave-prod-serv / clave-unidad) con búsqueda.
        /// Proxea al SDK Bridge.
        /// </summary>
        /// <summary>
        /// Catálogos SAT (ej: usos_cfdi, formas_pago, regimenes).
        /// Proxea al SDK Bridge.
        /// Cache 1h en el cliente para minimizar carga.
        /// Cache server-side en memoria: solo se guardan respuestas exitosas del Bridge.
        /// </summary>
        [HttpGet("catalogo/{name}")]
        [ResponseCache(Duration = 3600, Location = ResponseCacheLocation.Client)]
        public async Task<IActionResult> CatalogoSAT(string name)
        {
            // Normalization comes before validation and before the cache lookup, so both see the
            // same key.
            name = (name ?? "").Trim().ToLowerInvariant();
            if (!_catalogosValidos.Contains(name))
            {
                return NotFound(new { ok = false, error = $"Catalogo SAT no existe: {name}", disponibles = _catalogosValidos });
            }

            // Keys are the normalized name, so "USOS_CFDI" and " usos_cfdi " share one entry. A
            // hit never contacts the bridge.
            if (_catalogoSatCache.TryGetValue(name, out var cachedJson))
            {
                return Content(cachedJson, "application/json");
            }

            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(5);
                var response = await client.GetAsync($"sdk/catalogo/{name}");
                var content = await response.Content.ReadAsStringAsync();
                if (!response.IsSuccessStatusCode)
                {
                    // The bridge's status code is passed through, with its body in detalle.
                    return StatusCode((int)response.StatusCode, new { ok = false, error = $"Bridge devolvio HTTP {(int)response.StatusCode}", detalle = content });
                }
                // Only successful bridge responses are cached, so a failed or unavailable catalog
                // is requested from the bridge again on the next call instead of being served
                // stale.
                _catalogoSatCache[name] = content;
                return Content(content, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Catalogo SAT {Name} no disponible (bridge caido?)", name);
                return StatusCode(503, new { ok = false, error = "Bridge no disponible. Reintenta cuando el SDK Bridge este corriendo.", detalle = ex.Message });
            }
        }

        /// <summary>Lista de vendedores desde orgEmployee.</summary>
        // ── CFDI Relacionados ─────────────────
        //
        // Proxy a los endpoints sdk/cfdi-* del SDK Bridge.
        // Acciones: tipos de relacion, buscar documentos, agregar relacion, remover.

        /// <summary>Catalogo SAT c_TipoRelacion (proxea al bridge sdk/cfdi-tipos-relacion).</summary>
        [HttpGet("cfdi-tipos-relacion")]
        public async Task<IActionResult> CfdiTiposRelacion()
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(5);
                var response = await client.GetAsync("sdk/cfdi-tipos-relacion");
                if (response.IsSuccessStatusCode)
                {
                    var content = await response.Content.ReadAsStringAsync();
                    return Content(content, "application/json");
                }
                // Unlike almacenes and condiciones-pago, there is no database fallback. Any
                // non-success from the bridge becomes 503.
                return StatusCode(503, new { ok = false, error = "Bridge no disponible." });
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error consultando tipos de relacion CFDI");
                return StatusCode(500, new { ok = false, error = ex.Message });
            }
        }

        /// <summary>Busca documentos del mismo cliente para relacionar.</summary>
        [HttpGet("cfdi-relaciones/buscar")]
        public async Task<IActionResult> CfdiRelacionesBuscar([FromQuery] string? q, [FromQuery] long? clienteId, [FromQuery] long? excluirDocId)
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(5);
                // The ids are appended only when supplied, so the bridge sees no parameter rather
                // than an empty one.
                var url = $"sdk/cfdi-relaciones/buscar?q={Uri.EscapeDataString(q ?? "")}";
                if (clienteId.HasValue) url += $"&clienteId={clienteId.Value}";
                if (excluirDocId.HasValue) url += $"&excluirDocId={excluirDocId.Value}";
                var response = await client.GetAsync(url);
                if (response.IsSuccessStatusCode)
                {
                    var content = await response.Content.ReadAsStringAsync();
                    return Content(content, "application/json");
                }
                return StatusCode(503, new { ok = false, error = "Bridge no disponible." });
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error buscando docs para relacionar");
                return StatusCode(500, new { ok = false, error = ex.Message });
            }
        }

        /// <summary>Crea relacion doc → relacionado en el SDK.</summary>
        [HttpPost("cfdi-relaciones")]
        public async Task<IActionResult> CfdiRelacionesAgregar([FromBody] System.Text.Json.JsonElement body)
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(10);
                // GetRawText forwards exactly the JSON received. No field is read or checked here,
                // so the bridge validates the body.
                var content = new StringContent(body.GetRawText(), System.Text.Encoding.UTF8, "application/json");
                var response = await client.PostAsync("sdk/cfdi-relaciones", content);
                var resText = await response.Content.ReadAsStringAsync();
                // The bridge's status code is not forwarded. The caller gets 200 with the bridge's
                // body, even when that body reports an error.
                return Content(resText, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error agregando relacion CFDI");
                return StatusCode(500, new { ok = false, error = ex.Message });
            }
        }

        /// <summary>Remueve relacion.</summary>
        [HttpDelete("cfdi-relaciones/{relacionId}")]
        public async Task<IActionResult> CfdiRelacionesEliminar(long relacionId)
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(10);
                // relacionId is bound as long, so it can be placed in the path without escaping.
                var response = await client.DeleteAsync($"sdk/cfdi-relaciones/{relacionId}");
                var resText = await response.Content.ReadAsStringAsync();
                return Content(resText, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error eliminando relacion CFDI {Id}", relacionId);
                return StatusCode(500, new { ok = false, error = ex.Message });
            }
        }

        /// <summary>
        /// The bridge is tried first with a 3s timeout. On any exception or non-success status the
        /// SQL query runs, and the bridge exception is discarded without logging.
        /// </summary>