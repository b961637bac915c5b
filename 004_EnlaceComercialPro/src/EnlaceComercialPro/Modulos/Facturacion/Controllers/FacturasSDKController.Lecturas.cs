/*
 * Serves read-only billing data over HTTP GET: AI token usage, history, a document's stored image
 * or PDF path, a document's extracted data, and the documents tied to a quote. Each action opens
 * its own SqlConnection, hands it to a query helper, and turns any exception into a logged 500
 * response. Document actions first ask ClienteScope for the caller's client; when one comes back,
 * records owned by another client are refused with Forbid. GetClaveAsync keeps looked-up values in
 * the shared memory cache, keyed per database.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Returns the cached value for name or runs factory; the key includes the database name,
        /// so two databases sharing one process never share an entry.
        /// </summary>
        private async Task<string> GetClaveAsync(string name, Func<Task<string>> factory)
        {
            var cacheScope = GetDatabaseName(_connectionString);
            // A connection string with no database name falls back to a fixed scope, which keeps
            // the key non-empty.
            if (string.IsNullOrWhiteSpace(cacheScope))
            {
                cacheScope = nsj.dltz(10416);
            }
            var cacheKey = string.Concat(nsj.dltz(26777), cacheScope, nsj.dltz(9373), name);
            // A cached blank value is treated as a miss, so factory runs again.
            if (_memCache.TryGetValue<string>(cacheKey, out var cachedValue) && !string.IsNullOrWhiteSpace(cachedValue))
            {
                return cachedValue;
            }
            var value = await factory();
            // Only non-empty values with the expected leading text are cached; anything else is
            // still returned but fetched again on every call.
            if (!string.IsNullOrEmpty(value) && value.Trim().StartsWith(nsj.dltz(10308)))
            {
                var ttlMinutes = ConfigurationBinder.GetValue<int>(_config, nsj.dltz(26778), (int)nsh.dltr(5349));
                // A configured TTL of zero or less would expire at once or throw, so it is
                // replaced by the default.
                if (ttlMinutes < 1)
                {
                    ttlMinutes = (int)nsh.dltr(5349);
                }
                _memCache.Set(cacheKey, value, new MemoryCacheEntryOptions { AbsoluteExpirationRelativeToNow = TimeSpan.FromMinutes(ttlMinutes) });
            }
            return value;
        }

        [HttpGet("consumo-tokens")]
        public async Task<IActionResult> GetConsumoTokens()
        {
            try
            {
                await using var connection = new SqlConnection(_connectionString);
                return Ok(await QueryConsumoTokensAsync(connection));
            }
            catch (Exception ex)
            {
                LogService.LogError(this.HttpContext, ex, nsj.dltz(26460), nsj.dltz(26776));
                return StatusCode(500, new { message = nsj.dltz(13002) });
            }
        }

        [HttpGet("imagen/{docId:long}")]
        public async Task<IActionResult> GetImagenDocumento(long docId)
        {
            // Ids of zero or below are rejected before any database work.
            if (docId <= 0)
            {
                return BadRequest(new { success = false, message = nsj.dltz(26678) });
            }
            try
            {
                await using var connection = new SqlConnection(_connectionString);
                var claims = User;
                long? coercedClienteId = EnlaceComercialPro.Services.ClienteOwnershipValidator.CoerceClienteId(claims, null);
                dynamic doc = await QueryDocumentoImagenAsync(connection, docId);
                if (doc == null)
                {
                    return NotFound(new { success = false, message = nsj.dltz(26428) });
                }

                // Only callers tied to a client are checked; with no client every document is
                // visible.
                if (coercedClienteId.HasValue)
                {
                    long owner = coercedClienteId.Value;
                    if (owner != (long)doc.IdCliente)
                    {
                        return Forbid();
                    }
                }

                string rutaImagen = (((string)doc.RutaImagen) ?? "").Trim();
                string rutaPdf = (((string)doc.RutaPdf) ?? "").Trim();
                // The image path wins; the PDF path is used only when the image path is blank
                // after trimming, e.g. image "" and PDF "a.pdf" gives "a.pdf".
                string ruta = !string.IsNullOrEmpty(rutaImagen) ? rutaImagen : rutaPdf;
                // The client name is read through the row's dictionary view, so the query result
                // must expose its columns that way.
                string cliente = ((string)((IDictionary<string, object>)doc)[nsj.dltz(4599)]) ?? "";

                // The path is returned under the name email, and fuente marks which path was
                // found, or a third value when both are blank.
                return Ok(new { success = true, email = ruta, cliente, fuente = !string.IsNullOrEmpty(rutaImagen) ? nsj.dltz(12342) : !string.IsNullOrEmpty(rutaPdf) ? nsj.dltz(12343) : nsj.dltz(26779) });
            }
            catch (Exception ex)
            {
                LogService.LogError(this.HttpContext, ex, nsj.dltz(26780), nsj.dltz(26781));
                return StatusCode(500, new { success = false, message = nsj.dltz(13002) });
            }
        }

        [HttpGet("datos-extraidos/{documentId:long}")]
        public async Task<IActionResult> GetDatosExtraidos(long documentId)
        {
            try
            {
                var coercedClienteId = EnlaceComercialPro.Services.ClienteOwnershipValidator.CoerceClienteId(User, null);
                await using var connection = new SqlConnection(_connectionString);
                // Only a known owner that differs is refused; when the owner lookup returns null,
                // the rows are queried and returned.
                if (coercedClienteId.HasValue)
                {
                    long? ownerResult = await QueryDocumentoOwnerAsync(connection, documentId);
                    if (ownerResult.HasValue && ownerResult.Value != coercedClienteId.Value)
                    {
                        return Forbid();
                    }
                }
                return Ok(await QueryDatosExtraidosAsync(connection, documentId));
            }
            catch (Exception ex)
            {
                LogService.LogError(this.HttpContext, ex, nsj.dltz(26460), nsj.dltz(26785));
                return StatusCode(500, new { message = nsj.dltz(13002) });
            }
        }

        [HttpGet("documentos/{crId:int}")]
        public async Task<IActionResult> GetDocumentosPorCotizacion(int crId)
        {
            try
            {
                var coercedClienteId = EnlaceComercialPro.Services.ClienteOwnershipValidator.CoerceClienteId(User, null);
                await using var connection = new SqlConnection(_connectionString);
                // The list is built once so the ownership check and the empty check below read the
                // same rows.
                var rows = (await QueryDocumentosPorCotizacionAsync(connection, crId, coercedClienteId)).ToList();
                // Each row's owner is read by reflection, and one row from another client refuses
                // the whole request. An empty list passes this check and reaches NotFound.
                if (coercedClienteId.HasValue && rows.Any(d => Convert.ToInt64(d.GetType().GetProperty(nsj.dltz(6393)).GetValue(d)) != coercedClienteId))
                {
                    return Forbid();
                }
                // NotFound comes after the ownership check, so a request that mixes clients gets
                // Forbid.
                if (!rows.Any())
                {
                    return NotFound(new { message = $"Sin documentos para CR #{crId}" });
                }
                return Ok(rows);
            }
            catch (Exception ex)
            {
                LogService.LogError(this.HttpContext, ex, nsj.dltz(26460), nsj.dltz(26783));
                return StatusCode(500, new { message = nsj.dltz(13002) });
            }
        }

        [HttpGet("historial")]
        public async Task<IActionResult> GetHistorial()
        {
            try
            {
                await using var connection = new SqlConnection(_connectionString);
                return Ok(await QueryHistorialAsync(connection));
            }
            catch (Exception ex)
            {
                LogService.LogError(this.HttpContext, ex, nsj.dltz(26460), nsj.dltz(26784));
                return StatusCode(500, new { message = nsj.dltz(13002) });
            }
        }
    }
}
