/*
 * Forwards invoicing requests to a bridge service and returns its answers. Tax-authority catalogs
 * are checked against an allowed set, and successful responses are kept in a cache keyed by the
 * normalized name. Product and unit searches pass the bridge's JSON straight back. Creating or
 * deleting a document relation first validates the input, then asks RelacionBloqueadaAsync whether
 * the owning document is locked, and only then calls the bridge, whose raw reply goes through
 * RespuestaBridgeSaneada.
 */
using System.Text;
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        // ============================================================
        // Catálogos SAT — Bridge /api/sat/catalogos/{name} (contrato exacto)
        // ============================================================

        [HttpGet("catalogos/{name}")]
        public async Task<IActionResult> ObtenerCatalogoSat(string name)
        {
            // A null name becomes empty, and case and spaces are normalized, so " Foo " and "foo"
            // share one allow-list check and one cache entry.
            var key = (name ?? "").Trim().ToLowerInvariant();
            if (!_catalogosValidos.Contains(key))
                return NotFound(new { success = false, mensaje = $"Catálogo no soportado: {key}", disponibles = _catalogosValidos });

            // A cache hit returns the stored body without contacting the bridge.
            if (_catalogoSatCache.TryGetValue(key, out var cached))
                return Content(cached, "application/json");

            try
            {
                using var client = _bridgeFactory.Create();
                // HttpClient only accepts a Timeout before its first request, so it is set right
                // after creation; exceeding it throws and lands in the catch below.
                client.Timeout = TimeSpan.FromSeconds(30);
                var resp = await client.GetAsync($"/api/sat/catalogos/{key}");
                var content = await resp.Content.ReadAsStringAsync();

                // The bridge's own status code is passed through, with its body as detail, and
                // nothing is cached.
                if (!resp.IsSuccessStatusCode)
                    return StatusCode((int)resp.StatusCode, new { success = false, mensaje = $"El Bridge respondió con estado {(int)resp.StatusCode}", detalle = content });

                // Only successful bodies are stored, so a failed fetch is retried on the next
                // call.
                _catalogoSatCache[key] = content;
                return Content(content, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error consultando catálogo SAT {Name}", key);
                // Network errors and timeouts become 502, and the exception text stays in the log
                // rather than the response.
                return StatusCode(502, new { success = false, mensaje = "Error consultando el catálogo SAT", detalle = "Ocurrió un error al procesar la solicitud" });
            }
        }

        // Proxy hacia Bridge /api/sat/catalogos/{subcat}/buscar-todo. GET simple, respuesta
        // JSON directa. Valida subcat en el BFF antes de la llamada cross-host.
        private async Task<IActionResult> ProxyCatalogoCompletoAhoraAsync(string subcat, string? q, int limit)
        {
            // Only these two subcatalogs reach the bridge, and the same normalization as the
            // catalog endpoint is applied first.
            subcat = (subcat ?? "").Trim().ToLowerInvariant();
            if (subcat != "prod-serv" && subcat != "unidad")
                return NotFound(new { success = false, mensaje = $"Subcatálogo ejecutable no soportado: {subcat}", disponibles = new[] { "prod-serv", "unidad" } });

            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(60);
                // An empty q is still sent as "q=", and limit is forwarded unchanged without range
                // checks.
                string query = $"?q={Uri.EscapeDataString(q ?? "")}&limit={limit}";
                var resp = await client.GetAsync($"/api/sat/catalogos/{subcat}/buscar-todo{query}");
                var json = await resp.Content.ReadAsStringAsync();
                // The bridge body is returned as UTF-8 JSON whatever status the bridge gave.
                return Content(json, "application/json", Encoding.UTF8);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en buscar-todo de catálogo SAT {Sub}", subcat);
                return StatusCode(502, new { success = false, mensaje = "Error consultando el catálogo SAT", detalle = "Ocurrió un error al procesar la solicitud" });
            }
        }

        // ============================================================
        // Relaciones entre documentos — delega al Bridge.
        // ============================================================

        [HttpPost("relaciones")]
        public async Task<IActionResult> CrearRelacion([FromBody] JsonElement body)
        {
            try
            {
                // A missing or non-numeric id leaves 0 because the empty catches swallow the parse
                // error, and the positive-id check below then rejects it.
                long documentId = 0;
                long sourceDocumentId = 0;
                // The relation type defaults to "04" when the property is absent or not a string.
                // For example, {"documentId":15,"sourceDocumentId":9} passes validation with type
                // "04".
                string tipoRelacion = "04";

                try { documentId = body.GetProperty("documentId").GetInt64(); } catch { }
                try { sourceDocumentId = body.GetProperty("sourceDocumentId").GetInt64(); } catch { }
                try
                {
                    if (body.TryGetProperty("tipoRelacion", out var tipoEl) && tipoEl.ValueKind == JsonValueKind.String)
                        tipoRelacion = (tipoEl.GetString() ?? "").Trim();
                }
                catch { }

                if (documentId <= 0 || sourceDocumentId <= 0)
                    return BadRequest(new { success = false, error = "documentId y sourceDocumentId son requeridos" });

                // The match is exact, so "4" or "08" is rejected. The trimmed value must be one of
                // the seven two-digit codes.
                if (Array.IndexOf(new[] { "01", "02", "03", "04", "05", "06", "07" }, tipoRelacion) < 0)
                    return BadRequest(new { success = false, error = "Tipo de relación no válido" });

                // The lock check comes after the cheap input checks and before any bridge call. A
                // non-null result is the message sent back to the client.
                var bloqueo = await RelacionBloqueadaAsync(documentId);
                if (bloqueo != null)
                    return BadRequest(new { success = false, error = bloqueo });

                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(30);
                // Only the three validated fields are forwarded, so any other properties in the
                // incoming body are dropped.
                var content = new StringContent(JsonSerializer.Serialize(new { documentId, sourceDocumentId, tipoRelacion }), Encoding.UTF8, "application/json");

                var resp = await client.PostAsync("/api/relaciones/crear", content);
                var raw = await resp.Content.ReadAsStringAsync();
                return RespuestaBridgeSaneada(raw);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error creando relación de documentos");
                return StatusCode(500, new { success = false, mensaje = "Ocurrió un error al procesar la solicitud" });
            }
        }

        [HttpGet("relaciones/documentos")]
        public async Task<IActionResult> BuscarDocumentosRelacionables([FromQuery] string? q, [FromQuery] long? clienteId, [FromQuery] long? excluirDocId)
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(30);
                // q is always present, even when empty, and the optional filters are appended only
                // when supplied.
                string url = "/api/relaciones/documentos?q=" + Uri.EscapeDataString(q ?? "");
                if (clienteId.HasValue)
                    url += $"&clienteId={clienteId.Value}";
                if (excluirDocId.HasValue)
                    url += $"&excluirDocId={excluirDocId.Value}";

                var resp = await client.GetAsync(url);
                // Any non-success bridge status is reported as 502, and the bridge's body is not
                // shown to the client.
                if (!resp.IsSuccessStatusCode)
                    return StatusCode(502, new { success = false, mensaje = "No se pudieron consultar los documentos" });

                var json = await resp.Content.ReadAsStringAsync();
                return Content(json, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error buscando documentos relacionables");
                return StatusCode(500, new { success = false, mensaje = "Ocurrió un error al procesar la solicitud" });
            }
        }

        [HttpDelete("relaciones/{relacionId:long}")]
        public async Task<IActionResult> EliminarRelacion(long relacionId)
        {
            try
            {
                long? documentId;
                // The connection is disposed as soon as the owning document is known, before the
                // slower bridge call starts.
                using (var cn = new SqlConnection(_connectionString))
                {
                    documentId = await RelacionCrudController.PropietarioDeRelacionPorIdAsync(cn, relacionId);
                }

                // A relation with no owning document is reported as 404 without contacting the
                // bridge.
                if (!documentId.HasValue)
                    return NotFound(new { success = false, error = "Relación no encontrada" });

                // The lock is checked on the relation's owning document, the same rule that guards
                // creation.
                var bloqueo = await RelacionBloqueadaAsync(documentId.Value);
                if (bloqueo != null)
                    return BadRequest(new { success = false, error = bloqueo });

                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(30);
                var resp = await client.DeleteAsync($"/api/relaciones/{relacionId}");
                var raw = await resp.Content.ReadAsStringAsync();
                return RespuestaBridgeSaneada(raw);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error eliminando relación {Id}", relacionId);
                return StatusCode(500, new { success = false, mensaje = "Ocurrió un error al procesar la solicitud" });
            }
        }
    }
}
