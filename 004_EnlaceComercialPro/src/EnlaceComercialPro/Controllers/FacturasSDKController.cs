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
        [HttpGet("catalogo-sat/{subcat}")]
        public async Task<IActionResult> CatalogoSATMasivo(string subcat, [FromQuery] string q = "", [FromQuery] int limit = 20)
        {
            // Trimming and lowercasing happen before the check, so "Clave-Unidad " is accepted as
            // "clave-unidad".
            subcat = (subcat ?? "").Trim().ToLowerInvariant();
            if (subcat != "clave-prod-serv" && subcat != "clave-unidad")
            {
                return NotFound(new { ok = false, error = $"Subcatalogo SAT no existe: {subcat}", disponibles = new[] { "clave-prod-serv", "clave-unidad" } });
            }

            try
            {
                using var client = _bridgeFactory.Create();
                // Timeout expiry throws, so a slow bridge ends in the 503 branch rather than
                // holding the request.
                client.Timeout = TimeSpan.FromSeconds(8);
                // q is escaped, so "caja & tapa" is sent as "caja%20%26%20tapa" instead of
                // splitting the query string. limit passes through unchecked.
                var qs = $"?q={Uri.EscapeDataString(q ?? "")}&limit={limit}";
                var response = await client.GetAsync($"sdk/catalogo-sat/{subcat}{qs}");
                var content = await response.Content.ReadAsStringAsync();
                // The bridge body is relayed as-is with status 200, whatever status the bridge
                // returned. Only exceptions reach the 503 path.
                return Content(content, "application/json", System.Text.Encoding.UTF8);
            }
            catch (Exception ex)
            {
                // This also covers connection refusal and timeouts, not only bridge errors.
                _logger.LogWarning(ex, "Catalogo SAT masivo {Sub} no disponible (bridge caido?)", subcat);
                return StatusCode(503, new { ok = false, error = "Bridge no disponible. Reintenta cuando el SDK Bridge este corriendo.", detalle = ex.Message });
            }
        }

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
        [HttpGet("vendedores")]
        public async Task<IActionResult> Vendedores()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // NOLOCK reads can include uncommitted rows. DeletedOn IS NULL leaves out
                // soft-deleted rows.
                var rows = await db.QueryAsync<object>(@"
                    SELECT e.EmployeeID AS id,
                           e.BusinessEntityID AS businessEntityId,
                           ISNULL(be.OfficialName, e.EmployeeNumber) AS nombre,
                           e.EmployeeNumber AS numero
                    FROM orgEmployee e WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = e.BusinessEntityID
                    WHERE e.DeletedOn IS NULL
                    ORDER BY ISNULL(be.OfficialName, e.EmployeeNumber)");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error consultando vendedores");
                // Any database failure yields 200 with an empty list, so the caller cannot tell an
                // error from no data.
                return Ok(Array.Empty<object>());
            }
        }

        /// <summary>Almacenes desde el Bridge. Si el Bridge no responde con éxito,
        /// caemos a SELECT a BD directa.</summary>
        [HttpGet("almacenes")]
        public async Task<IActionResult> Almacenes()
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(3);
                var response = await client.GetAsync("sdk/almacenes");
                // A non-success status falls through to the database query, the same as an
                // exception.
                if (response.IsSuccessStatusCode)
                {
                    var content = await response.Content.ReadAsStringAsync();
                    return Content(content, "application/json");
                }
            }
            catch (Exception ex)
            {
                // Debug level is used because a missing bridge is an expected path that the SQL
                // query below handles.
                _logger.LogDebug(ex, "Bridge no disponible para almacenes, fallback a BD");
            }

            // Fallback: DB directa
            try
            {
                using var db = new SqlConnection(_connectionString);
                var rows = await db.QueryAsync<object>(@"
                    SELECT DepotID AS id, CAST(DepotID AS NVARCHAR(20)) AS clave, DepotName AS nombre
                    FROM orgDepot WITH(NOLOCK)
                    WHERE DeletedOn IS NULL
                    ORDER BY DepotName");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error consultando almacenes (fallback BD)");
                return Ok(Array.Empty<object>());
            }
        }

        /// <summary>
        /// Lista condiciones de pago via bridge. Si el bridge no responde con éxito,
        /// caemos a SELECT directo a BD (tabla engPaymentTerm).
        /// </summary>
        [HttpGet("condiciones-pago")]
        public async Task<IActionResult> CondicionesPago()
        {
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(3);
                var response = await client.GetAsync("sdk/condiciones-pago");
                if (response.IsSuccessStatusCode)
                {
                    var content = await response.Content.ReadAsStringAsync();
                    return Content(content, "application/json");
                }
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "Bridge no disponible para condiciones-pago, fallback a BD");
            }

            // Fallback: SELECT directo a BD
            try
            {
                using var db = new SqlConnection(_connectionString);
                // A null NumberOfDays is reported and sorted as 0, so those terms appear first
                // alongside zero-day terms, then by name.
                var rows = await db.QueryAsync<object>(@"
                    SELECT PaymentTermID as id,
                           PaymentTermName as nombre,
                           ISNULL(NumberOfDays, 0) as dias
                    FROM engPaymentTerm WITH(NOLOCK)
                    WHERE DeletedOn IS NULL
                    ORDER BY ISNULL(NumberOfDays, 0), PaymentTermName");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error consultando condiciones de pago");
                return Ok(Array.Empty<object>());
            }
        }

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
        [HttpGet("clientes")]
        public async Task<IActionResult> ClientesSDK()
        {
            // Intentar primero contra el Bridge SDK
            try
            {
                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(3);
                var response = await client.GetAsync("sdk/clientes");
                if (response.IsSuccessStatusCode)
                {
                    var content = await response.Content.ReadAsStringAsync();
                    return Content(content, "application/json");
                }
            }
            catch (Exception) { /* Bridge inactivo o sin SDK → fallback a SQL directo */ }

            // Fallback: consulta directa a SQL
            try
            {
                using var db = new SqlConnection(_connectionString);
                var rows = await db.QueryAsync<object>(@"
                    SELECT c.BusinessEntityID as id, b.OfficialName as Nombre 
                    FROM orgCustomer c WITH(NOLOCK) 
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID 
                    WHERE c.DeletedOn IS NULL 
                    ORDER BY b.OfficialName");
                return Ok(rows);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Consulta póliza contable + transacciones por el documentId de la factura.
        /// Consulta SQL directa a accPoliza/accPolizaTransaccion (no pasa por el SDK Bridge).
        /// </summary>
        [HttpGet("poliza/{documentId}")]
        public async Task<IActionResult> ObtenerPoliza(long documentId)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // If several undeleted entries share the DocumentID, the ORDER BY makes this
                // return the one with the highest PolizaID.
                var poliza = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT p.PolizaID, p.Reference, p.Tipo, p.Num, p.Fecha, p.Concepto,
                           p.EntityName, p.Ejercicio, p.Periodo, p.CreatedOn,
                           CASE WHEN p.SynchronizedOn IS NOT NULL THEN 1 ELSE 0 END AS Sincronizada,
                           p.SynchronizedOn
                    FROM accPoliza p WITH(NOLOCK)
                    WHERE p.DocumentID = @documentId AND p.DeletedOn IS NULL
                    ORDER BY p.PolizaID DESC",
                    new { documentId });

                // A document without an entry gets 200 with ok=false, not 404.
                if (poliza == null)
                    return Ok(new { ok = false, mensaje = "No existe póliza para este documento" });

                // The cast gives the pid parameter the type long instead of leaving it dynamic.
                var transacciones = await db.QueryAsync<dynamic>(@"
                    SELECT t.PolizaTransaccionID, t.NumCta, t.NombreCta, t.NumCtaAlias,
                           t.Concepto, t.Debe, t.Haber, t.Moneda, t.TipCamb,
                           t.AccountingCatalogID, t.Referencia
                    FROM accPolizaTransaccion t WITH(NOLOCK)
                    WHERE t.PolizaID = @pid
                    ORDER BY t.PolizaTransaccionID",
                    new { pid = (long)poliza.PolizaID });

                return Ok(new { ok = true, poliza, transacciones });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, error = ex.Message });
            }
        }
    }
}
