/*
 * Exposes the authorized order-capture HTTP API under api/pedidos. Catalog, price, history and
 * dictionary reads go to IPedidosService, while product mapping, client names and order lists are
 * read or written directly through Dapper. Each of those handlers opens its own SqlConnection from
 * the per-request connection string and disposes it before returning. GenerarEntrega links an
 * order row to an external delivery document through the Bridge HTTP service and records the
 * returned ID back on the row. Static helpers check uploaded image headers and read loosely keyed
 * JSON order items.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Data.SqlClient;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using SynoBex.Modulos.Inventarios.Servicios;
using Microsoft.AspNetCore.Authorization;
using System.Net.Http;
using System.Net.Http.Json;
using System.Threading.Tasks;
using System.Text;

namespace EnlaceComercialPro.Controllers
{
    [Authorize]
    [RequiresModule("MOD_PEDIDOS", "MOD_COMERCIAL")]
    [Route("api/pedidos")]
    [ApiController]
    public class PedidosController : ControllerBase
    {
        private readonly IPedidosService _pedidosService;
        private readonly IInventoryService _inventoryService;
        private readonly IConnectionStringAccessor _connectionStringAccessor;
        private readonly BridgeHttpClientFactory _bridgeFactory;

        private readonly SmtpEmailService _emailService;
        private readonly ILogger<PedidosController> _logger;

        /// <summary>
        /// Expression-bodied, so GetConexionIBC is called again on every access rather than cached
        /// at construction.
        /// </summary>
        private string _connectionString => _connectionStringAccessor.GetConexionIBC();

        public PedidosController(IPedidosService pedidosService, IConfiguration configuration, IInventoryService inventoryService, IConnectionStringAccessor connectionStringAccessor, BridgeHttpClientFactory bridgeFactory, SmtpEmailService emailService, ILogger<PedidosController> logger)

        {
            _pedidosService = pedidosService;
            _inventoryService = inventoryService;
            _connectionStringAccessor = connectionStringAccessor;
            _bridgeFactory = bridgeFactory;
            _emailService = emailService;
            _logger = logger;
        }

        /// <summary>
        /// The read endpoints from here down to GetListaPreciosFrecuentes only forward to
        /// IPedidosService; any exception becomes a 500 whose body is just the exception message
        /// text.
        /// </summary>
        [HttpGet("todas-las-plantas")]
        public async Task<IActionResult> GetTodasLasPlantas()
        {
            try
            {
                var data = await _pedidosService.GetTodasLasPlantasAsync();
                return Ok(data);
            }
            catch (Exception ex) { return StatusCode(500, ex.Message); }
        }

        [HttpGet("historial-productos/{clienteId}")]
        public async Task<IActionResult> GetHistorialProductos(int clienteId)
        {
            try
            {
                var data = await _pedidosService.GetHistorialProductosAsync(clienteId);
                return Ok(data);
            }
            catch (Exception ex) { return StatusCode(500, ex.Message); }
        }

        [HttpGet("catalogo-completo")]
        public async Task<IActionResult> GetCatalogoCompleto()
        {
            try
            {
                var data = await _pedidosService.GetCatalogoCompletoAsync();
                return Ok(data);
            }
            catch (Exception ex) { return StatusCode(500, ex.Message); }
        }

        [HttpGet("diccionario-pedidos/{clienteId}")]
        public async Task<IActionResult> GetDiccionario(int clienteId)
        {
            try
            {
                var data = await _pedidosService.GetDiccionarioAsync(clienteId);
                return Ok(data);
            }
            catch (Exception ex) { return StatusCode(500, ex.Message); }
        }

        /// <summary>
        /// Returns a fixed success flag once the service call completes; the stored result is not
        /// echoed back.
        /// </summary>
        [HttpPost("aprender-producto")]
        public async Task<IActionResult> AprenderProducto([FromBody] DiccionarioAprendizaje data)
        {
            try { await _pedidosService.AprenderProductoAsync(data); return Ok(new { success = true }); }
            catch (Exception ex) { return StatusCode(500, ex.Message); }
        }

        /// <summary>
        /// Route order is product first, then client, matching the argument order passed to the
        /// service.
        /// </summary>
        [HttpGet("precio-especifico/{productId}/{clienteId}")]
        public async Task<IActionResult> GetPrecioEspecifico(int productId, int clienteId)
        {
            try
            {
                var data = await _pedidosService.GetPrecioEspecificoAsync(productId, clienteId);
                return Ok(data);
            }
            catch (Exception ex) { return StatusCode(500, ex.Message); }
        }

        [HttpGet("lista-precios-frecuentes/{clienteId}")]
        public async Task<IActionResult> GetListaPreciosFrecuentes(int clienteId)
        {
            try
            {
                var data = await _pedidosService.GetListaPreciosFrecuentesAsync(clienteId);
                return Ok(data);
            }
            catch (Exception ex) { return StatusCode(500, ex.Message); }
        }

        // Guardar/actualizar homologación código cliente → producto local
        [HttpPost("guardar-homologacion")]
        public async Task<IActionResult> GuardarHomologacion([FromBody] HomologacionRequest req)
        {
            try
            {
                // The statement is an upsert keyed on the Cliente and CodigoCliente pair: an
                // existing mapping has its local product and description overwritten, otherwise a
                // new row is inserted. Dapper binds the @ parameters from the request properties
                // with the same names.
                using (var db = new SqlConnection(_connectionString))
                {
                    var sql = @"
                    IF EXISTS (SELECT 1 FROM cfgHomologacionProductos WHERE Cliente = @Cliente AND CodigoCliente = @CodigoCliente)
                        UPDATE cfgHomologacionProductos SET LocalProductID = @LocalProductID, DescripcionCliente = @DescripcionCliente WHERE Cliente = @Cliente AND CodigoCliente = @CodigoCliente
                    ELSE
                        INSERT INTO cfgHomologacionProductos (Cliente, CodigoCliente, DescripcionCliente, LocalProductID) VALUES (@Cliente, @CodigoCliente, @DescripcionCliente, @LocalProductID)";
                    await db.ExecuteAsync(sql, req);
                    return Ok(new { success = true });
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, message = ex.Message }); }
        }

        [HttpGet("cliente-nombre/{clienteId}")]
        public async Task<IActionResult> GetClienteNombre(int clienteId)
        {
            try
            {
                using (var db = new SqlConnection(_connectionString))
                {
                    // QueryFirstOrDefaultAsync yields null when no entity has that ID, which the
                    // next line turns into the fixed unknown-client label instead of a 404.
                    var nombre = await db.QueryFirstOrDefaultAsync<string>(
                        "SELECT OfficialName FROM orgBusinessEntity WHERE BusinessEntityID = @clienteId",
                        new { clienteId });
                    return Ok(new { nombre = nombre ?? "CLIENTE DESCONOCIDO" });
                }
            }
            catch (Exception ex) { return StatusCode(500, ex.Message); }
        }
                using (var db = new SqlConnection(_connectionString))
                using (var db = new SqlConnection(_connectionString))
                using (var db = new SqlConnection(_connectionString))

        // Historial de pedidos del cliente
        // Si el usuario tiene rol "Compras", solo ve los pedidos que él mismo creó.
        // Los demás roles ven todos los del cliente.
        [HttpGet("mis-pedidos/{clienteId}")]
        public async Task<IActionResult> GetMisPedidos(int clienteId)
        {
            try
            {
                using (var db = new SqlConnection(_connectionString))
                {
                    // Only the first role claim is checked, so a user holding several roles is
                    // filtered only if Compras is the first one listed.
                    var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
                    var usuario = User.Identity?.Name;
                    var sql = @"
                    SELECT TOP 30 IdPedido, Planta, FechaPedido, Estatus, NotasCliente, DetalleJSON
                    FROM ECP_Pedidos
                    WHERE BusinessEntityID = @clienteId";
                    // The user filter must be appended before ORDER BY, or the resulting SQL would
                    // be invalid; usuario is always sent as a parameter even when the filter is
                    // absent.
                    if (rol == "Compras") sql += " AND Usuario = @usuario";
                    sql += " ORDER BY FechaPedido DESC";
                    // TOP 30 together with the descending date order returns the client's 30 most
                    // recent orders.
                    var pedidos = await db.QueryAsync<PedidoBandejaDto>(sql, new { clienteId, usuario });
                    return Ok(pedidos.ToList());
                }
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        // Todos los pedidos (sin filtro de cliente)
        [HttpGet("todos-pedidos-cliente")]
        public async Task<IActionResult> GetTodosPedidosCliente()
        {
            try
            {
                using (var db = new SqlConnection(_connectionString))
                {
                    // Orders are ranked by status first: CREADO 0, EN PREPARACIÓN 1, EN RUTA 2,
                    // ENTREGADO 3, any other value 4. Within a rank, newer orders come first. For
                    // example, an old CREADO order still precedes a new ENTREGADO one. NOLOCK
                    // applies only to the client-name join.
                    var sql = @"
                    SELECT TOP 100 p.IdPedido, p.BusinessEntityID, b.OfficialName AS Cliente,
                           p.Planta, p.FechaPedido, p.Estatus, p.NotasCliente, p.DetalleJSON
                    FROM ECP_Pedidos p
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON p.BusinessEntityID = b.BusinessEntityID
                    ORDER BY 
                        CASE p.Estatus WHEN 'CREADO' THEN 0 WHEN 'EN PREPARACIÓN' THEN 1 WHEN 'EN RUTA' THEN 2 WHEN 'ENTREGADO' THEN 3 ELSE 4 END,
                        p.FechaPedido DESC";
                    // Rows are dynamic, so the JSON property names come straight from the column
                    // names and aliases, such as Cliente for OfficialName.
                    var pedidos = await db.QueryAsync<dynamic>(sql);
                    return Ok(pedidos.ToList());
                }
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

                using (var db = new SqlConnection(_connectionString))
                            Codigo = LeerCadena(item, "codigo", "Codigo", "ProductKey", "clave"),
                            Descripcion = LeerCadena(item, "descripcion", "Descripcion", "Description", "nombre"),
                            Cantidad = LeerDecimal(item, "cantidad", "Cantidad", "qty"),
                            PrecioUnitario = LeerDecimal(item, "precio", "Precio", "PrecioUnitario", "price")
            using (var db = new SqlConnection(_connectionString))
                using (var db = new SqlConnection(_connectionString))
                using (var db = new SqlConnection(_connectionString))
        }

        /// <summary>
        /// Genera el documento de Entrega en BriteVex a partir del documentId del Pedido (origen) vía el Bridge.
        /// Si el resultado lleva documentId, se persiste en ECP_Pedidos.
        /// Idempotente: no genera dos veces si BriteVexDocumentIDEntrega ya está lleno.
        /// </summary>
        [HttpPost("generar-entrega")]
        public async Task<IActionResult> GenerarEntrega([FromBody] GenerarEntregaRequest request)
        {
            // Rejects a missing body or a non-positive ID before any database work.
            if (request == null || request.IdPedido <= 0)
                return BadRequest(new { success = false, message = "IdPedido requerido." });

            try
            {
                using (var db = new SqlConnection(_connectionString))
                {
                    // The scalar is null both when no row has this IdPedido and when the column is
                    // NULL; both cases lead to the association error below unless an override is
                    // supplied.
                    var docIdPedido = await db.ExecuteScalarAsync<long?>(
                        "SELECT BriteVexDocumentIDPedido FROM ECP_Pedidos WHERE IdPedido = @id",
                        new { id = request.IdPedido });

                    // Si el front mandó un override, lo persistimos ahora.
                    if (request.DocumentIdPedidoOverride.HasValue && request.DocumentIdPedidoOverride.Value > 0)
                    {
                        // The override is saved before the association check, so a valid override
                        // both unblocks this call and stays on the row for later calls.
                        docIdPedido = request.DocumentIdPedidoOverride.Value;
                        await db.ExecuteAsync(
                            "UPDATE ECP_Pedidos SET BriteVexDocumentIDPedido = @doc WHERE IdPedido = @id",
                            new { id = request.IdPedido, doc = docIdPedido.Value });
                    }

                    if (!docIdPedido.HasValue || docIdPedido.Value <= 0)
                    {
                        return BadRequest(new { success = false, needsAssociation = true,
                            message = "El pedido no esta asociado a un Pedido BriteVex. Asocia el DocumentID manualmente para poder generar la Entrega." });
                    }

                    // Idempotencia: si ya hay entrega, devolverla sin volver a llamar al Bridge.
                    var docEntregaExistente = await db.ExecuteScalarAsync<long?>(
                        "SELECT BriteVexDocumentIDEntrega FROM ECP_Pedidos WHERE IdPedido = @id",
                        new { id = request.IdPedido });

                    // If a delivery ID is already stored, the call returns it with already set to
                    // true and never reaches the Bridge, so repeating the request cannot create a
                    // second delivery.
                    if (docEntregaExistente.HasValue && docEntregaExistente.Value > 0)
                    {
                        return Ok(new { success = true, already = true, documentId = docEntregaExistente.Value,
                            message = $"Entrega ya generada previamente (doc #{docEntregaExistente.Value})." });
                    }

                    // The endpoint is relative, so the request depends on the base address of the
                    // client the factory creates.
                    using (var client = _bridgeFactory.Create())
                    {
                        // Timeout must be set before the first request is sent, because HttpClient
                        // rejects changes to it afterwards.
                        client.Timeout = TimeSpan.FromMinutes(2);
                        var endpoint = "sdk/generar-entrega";
                        var payload = new { documentIdPedido = docIdPedido.Value };
                        var content = new StringContent(System.Text.Json.JsonSerializer.Serialize(payload), System.Text.Encoding.UTF8, "application/json");

                        using (var response = await client.PostAsync(endpoint, content))
                        {
                            var responseString = await response.Content.ReadAsStringAsync();
                            // On a Bridge failure the Bridge's own status code is passed through
                            // to the caller, together with its raw body.
                            if (!response.IsSuccessStatusCode)
                            {
                                _logger.LogWarning("Bridge generar-entrega fallo pedido #{Id}: {Status} {Body}", request.IdPedido, response.StatusCode, responseString);
                                return StatusCode((int)response.StatusCode, new { success = false, message = "Error en Bridge: " + responseString });
                            }

                            long entregaDocId = 0;
                            string folio = "";
                            // Parsing here is best effort: on malformed JSON, or when documentId
                            // is missing or not an integer, entregaDocId stays 0 and folio stays
                            // empty, and the call still answers success without recording
                            // anything. A non-string folio is kept as its raw JSON text.
                            try
                            {
                                var respJson = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(responseString);
                                if (respJson.TryGetProperty("documentId", out var docProp) && docProp.TryGetInt64(out var docVal)) { entregaDocId = docVal; }
                                if (respJson.TryGetProperty("folio", out var folioProp)) { folio = folioProp.ValueKind == System.Text.Json.JsonValueKind.String ? (folioProp.GetString() ?? "") : folioProp.ToString(); }
                            }
                            catch (Exception exPa) { _logger.LogDebug(exPa, "No se pudo parsear response Bridge generar-entrega pedido #{Id}", request.IdPedido); }

                            if (entregaDocId > 0)
                            {
                                try
                                {
                                    // Stores the delivery ID and appends a CRLF line holding the
                                    // document number to NotasCliente. LEFT keeps the first 500
                                    // characters, so with notes already near that length the
                                    // appended line is cut off or lost. For example, notes of
                                    // "Urgente" with doc 812 become "Urgente", CRLF, then "... doc
                                    // #812".
                                    await db.ExecuteAsync(@"
                                    UPDATE ECP_Pedidos
                                    SET BriteVexDocumentIDEntrega = @doc,
                                        NotasCliente = LEFT(ISNULL(NotasCliente,'') + CHAR(13)+CHAR(10) + 'Entrega BriteVex: doc #' + CAST(@doc AS VARCHAR(20)), 500)
                                    WHERE IdPedido = @id",
                                        new { id = request.IdPedido, doc = entregaDocId });
                                }
                                catch (Exception exUpd)
                                {
                                    // A failed marker update is only logged; the caller still gets
                                    // success. Because the delivery ID is not stored, the
                                    // idempotence check will not catch a retry.
                                    _logger.LogWarning(exUpd, "Entrega creada (doc #{Doc}) pero falló UPDATE de marca en pedido #{Id}", entregaDocId, request.IdPedido);
                                }
                            }

                            // details re-parses the Bridge body; a body that is not JSON makes
                            // this throw, and the outer catch then answers 500.
                            return Ok(new { success = true, documentId = entregaDocId, folio, details = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(responseString) });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Database or HTTP exceptions, including a Bridge timeout, end here as a 500 with
                // the exception message appended.
                _logger.LogError(ex, "GenerarEntrega pedido #{Id} fallo", request.IdPedido);
                return StatusCode(500, new { success = false, message = "Error generando Entrega: " + ex.Message });
            }
                using var db = new SqlConnection(_connectionString);
        // Falls back to 1 when the SucursalId claim is missing, not an integer, or not positive.
        // For example, "7" gives 7, while "0" or "abc" give 1.
        private int GetSucursalIdFromClaim()
        {
            var val = User.FindFirst("SucursalId")?.Value;
            if (!int.TryParse(val, out int id) || id <= 0) return 1;
            return id;
        }

        // ==================== VISION: ESTADO DEL PROVEEDOR ====================
        // Indica si la API key está configurada y qué proveedor de IA está activo.
        // Este endpoint NO procesa imágenes; solo informa estado.
        [HttpGet("vision-status")]
        public IActionResult VisionStatus([FromServices] IConfiguration config)
        {
            // hasKey is true only when the decrypted value contains non-whitespace text. The key
            // itself is never returned, only whether it exists.
            var apiKey = EnlaceComercialPro.Services.SecureConfigService.Decrypt(config["Gemini:ApiKey"] ?? "");
            // When AI:Provider is unset the provider reads as Groq, and supportsVision is true
            // only for Gemini, compared case-insensitively.
            var provider = config["AI:Provider"] ?? "Groq";
            bool usingGemini = provider.Equals("Gemini", StringComparison.OrdinalIgnoreCase);
            bool hasKey = !string.IsNullOrWhiteSpace(apiKey);
            return Ok(new
            {
                hasApiKey = hasKey,
                provider = provider,
                supportsVision = usingGemini,
                model = config["Gemini:Model"] ?? "gemini-1.5-flash"
            });
        }

        // ==================== VISION: EXTRAER PRODUCTOS DE IMAGEN ====================
        // Recibe un multipart/form-data con la foto del pedido (orden de compra, captura de WhatsApp,
        // tabla de portal externo, etc.). Envía la imagen al servicio de IA con visión para que
        // interprete el contenido y retorne la lista JSON de productos {nombre, cantidad, unidad, codigo}.
        // La API key vive en el servidor; no se expone al frontend.
        private static readonly string VISION_PROMPT_PRODUCTOS =
                var raw = await ai.GetVisionCompletionAsync(VISION_PROMPT_PRODUCTOS, imagenBytes, mime);
        // Validacion por magic bytes.
        private static bool IsValidImageMagic(byte[] bytes, string declaredMime)
        {
            // Fewer than four bytes always fails. The WEBP and HEIC checks also need 12 bytes,
            // because they inspect later offsets. The first MIME substring that matches decides
            // which check runs, and a MIME type matching none of them is accepted without
            // inspection.
            if (bytes == null || bytes.Length < 4) return false;
            // JPEG: FF D8 FF
            if (declaredMime.Contains("jpeg") || declaredMime.Contains("jpg"))
                return bytes[0] == 0xFF && bytes[1] == 0xD8 && bytes[2] == 0xFF;
            // PNG: 89 50 4E 47
            if (declaredMime.Contains("png"))
                return bytes[0] == 0x89 && bytes[1] == 0x50 && bytes[2] == 0x4E && bytes[3] == 0x47;
            // WEBP: RIFF....WEBP
            if (declaredMime.Contains("webp"))
                return bytes.Length >= 12 && bytes[0] == 0x52 && bytes[1] == 0x49 && bytes[2] == 0x46 && bytes[3] == 0x46 && bytes[8] == 0x57 && bytes[9] == 0x45 && bytes[10] == 0x42 && bytes[11] == 0x50;
            // GIF: GIF
            if (declaredMime.Contains("gif"))
                return bytes[0] == 0x47 && bytes[1] == 0x49 && bytes[2] == 0x46;
            // HEIC: ftyp box
            if (declaredMime.Contains("heic") || declaredMime.Contains("heif"))
                return bytes.Length >= 12 && bytes[4] == 0x66 && bytes[5] == 0x74 && bytes[6] == 0x79 && bytes[7] == 0x70;
            // Mime desconocido — permitir.
            return true;
        }

        // Helper para leer propiedad de JsonElement con nombre primario y alternativas ordenadas.
        // Soporta keys en español (codigo/descripcion) e inglés (ProductKey/Description).
        internal static string LeerCadena(System.Text.Json.JsonElement el, params string[] keys)
        {
            // Keys are tried in the given order and the first one present wins, even if its value
            // is null or empty; TryGetProperty is case-sensitive. For example, {"Codigo": 123}
            // read with "codigo", "Codigo" skips "codigo" and returns "123" through ToString. It
            // throws if the element is not a JSON object.
            foreach (var k in keys)
            {
                if (el.TryGetProperty(k, out var v))
                {
                    return v.ValueKind == System.Text.Json.JsonValueKind.String ? (v.GetString() ?? "") : v.ToString();
                }
            }
            return "";
        }

        internal static decimal LeerDecimal(System.Text.Json.JsonElement el, params string[] keys)
        {
            // Unlike LeerCadena, a key that is present but cannot be parsed does not stop the
            // search, so the next key is tried. For example, {"cantidad":"abc","qty":3} yields 3.
            foreach (var k in keys)
            {
                if (el.TryGetProperty(k, out var v))
                {
                    if (v.ValueKind == System.Text.Json.JsonValueKind.Number && v.TryGetDecimal(out var n)) return n;
                    // Numeric strings are parsed with NumberStyles.Any under the invariant
                    // culture, so "1,234.50" gives 1234.50 and a comma is read only as a thousands
                    // separator.
                    if (v.ValueKind == System.Text.Json.JsonValueKind.String && decimal.TryParse(v.GetString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var s)) return s;
                }
            }
            // Returns 0 when no key is present or none parses, so a missing quantity or price
            // cannot be told apart from an explicit zero.
            return 0m;
        }
    }
}
