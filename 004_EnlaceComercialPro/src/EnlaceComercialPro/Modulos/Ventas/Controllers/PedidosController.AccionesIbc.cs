/*
 * The actions of the older api/pedidos controller (EnlaceComercialPro.Controllers.PedidosController,
 * left out of the build) that no piece of this controller serves: orders through the ERP robot,
 * customer plants and portal orders, invoicing, status, timeline, line edits, copies
 * and reading an order from a photo. Carried here unchanged; they keep the older copy's database
 * (the IBC connection).
 */
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using System.Net.Http.Json;
using System.Text;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController
    {
        /// <summary>
        /// Read from the accessor on every use, so each action below opens its own SqlConnection on
        /// that database. Dapper opens and closes the connection around each call unless the code
        /// opens it itself.
        /// </summary>
        private string _connectionStringIbc => _connectionStringAccessor.GetConexionIBC();

        /// <summary>
        /// Resolves each requested line to an orgProduct ID and posts the resolved lines to the
        /// bridge's sdk/generar-factura endpoint. When the request carries an IdPedido, it also
        /// stores the document id the bridge returns on that ECP_Pedidos row. Lines that cannot be
        /// resolved are dropped as long as at least one line resolves. Any exception, including a
        /// success body that is not JSON, ends in the outer catch with a 500.
        /// </summary>
        [HttpPost("crear-pedido-sdk")]
        public async Task<IActionResult> CrearPedidoSDK([FromBody] SolicitudPedidoRobot request)
        {
            try
            {
                // A null body, a null product list or an empty one is rejected before the
                // warehouse check and before any database work.
                if (request == null || request.Productos == null || request.Productos.Count == 0)
                {
                    return BadRequest(new { success = false, message = "El pedido está vacío." });
                }

                // The frozen-warehouse check uses the branch taken from the caller's claim. It
                // runs before any product lookup, so while it holds even a fully valid order is
                // refused with 400.
                if (await _inventoryService.IsAlmacenCongeladoAsync(GetSucursalIdFromClaim()))
                {
                    return BadRequest(new { success = false, message = "ALERTA: El almacén está CONGELADO por Inventario Físico en BriteVex. No se pueden inyectar pedidos temporalmente." });
                }

                using (var db = new SqlConnection(_connectionStringIbc))
                {
                    // productosPayload holds anonymous objects in the shape the bridge receives.
                    // noResueltos collects 'code'/'description' pairs and is used only for the
                    // error message.
                    var productosPayload = new List<object>();
                    var noResueltos = new List<string>();
                    foreach (var p in request.Productos)
                    {
                        long? prodId = null;
                        // Starts as the code the client sent. It is replaced by the catalog key
                        // only when the product is found by its description.
                        string claveFinal = p.Codigo;

                        if (!string.IsNullOrWhiteSpace(p.Codigo))
                        {
                            // The code matches either the product key or the numeric ProductID
                            // written as text, so a client may send either form.
                            var sqlProd = @"SELECT TOP 1 ProductID FROM orgProduct WHERE ProductKey = @codigo OR CAST(ProductID AS VARCHAR(50)) = @codigo";
                            prodId = await db.ExecuteScalarAsync<long?>(sqlProd, new { codigo = p.Codigo });
                        }

                        // This fallback runs only when the code gave nothing, either because it
                        // was blank or because it was not found. It requires an exact ProductName
                        // match, and the match also supplies the catalog key. Example: Codigo ""
                        // with a Descripcion equal to a catalog name resolves to that product's ID
                        // and ProductKey.
                        if (!prodId.HasValue && !string.IsNullOrWhiteSpace(p.Descripcion))
                        {
                            var prodPorDesc = await db.QueryFirstOrDefaultAsync<dynamic>(
                                "SELECT TOP 1 ProductID, ProductKey FROM orgProduct WHERE ProductName = @desc",
                                new { desc = p.Descripcion });
                            if (prodPorDesc != null)
                            {
                                prodId = (long)prodPorDesc.ProductID;
                                claveFinal = (string)prodPorDesc.ProductKey;
                                _logger.LogInformation("CrearPedidoSDK: producto resuelto por Descripcion (Codigo vacio): '{Desc}' -> ProductID={Id} Key={Key}",
                                    p.Descripcion, prodId, claveFinal);
                            }
                        }

                        // Quantity and unit price are passed to the bridge exactly as the client
                        // sent them.
                        if (prodId.HasValue)
                        {
                            productosPayload.Add(new {
                                productId = prodId.Value,
                                productKey = claveFinal,
                                productName = p.Descripcion,
                                quantity = p.Cantidad,
                                unitPrice = p.PrecioUnitario
                            });
                        }
                        else
                        {
                            noResueltos.Add($"'{p.Codigo}'/'{p.Descripcion}'");
                        }
                    }

                    // Reached only when every line failed. With two lines of which one resolved,
                    // the request goes ahead with one line and the other is left out without any
                    // message.
                    if (productosPayload.Count == 0)
                    {
                        var detalle = noResueltos.Count > 0 ? $" Productos no encontrados: {string.Join(", ", noResueltos)}" : "";
                        return BadRequest(new { success = false, message = $"No se pudieron validar los productos en BriteVex.{detalle}" });
                    }

                    // Optional request fields fall back to 0, empty strings or module 158, so the
                    // bridge always receives every key. clientId is passed through as given.
                    var requestPayload = new {
                        documentId = request.DocumentId ?? 0,
                        clientId = request.ClienteId,
                        moduleId = request.ModuleId ?? 158,
                        serie = request.Serie ?? "",
                        depotId = request.DepotId ?? 0,
                        planta = request.NombrePlanta ?? "",
                        ordenCompra = request.OrdenCompra ?? "",
                        productos = productosPayload
                    };

                    // The five-minute timeout is set on this client only. The endpoint is a
                    // relative path, resolved against whatever base address the factory's client
                    // carries.
                    using (var client = _bridgeFactory.Create())
                    {
                        client.Timeout = TimeSpan.FromMinutes(5);

                        var endpoint = "sdk/generar-factura";
                        // Serialized with System.Text.Json defaults, so the anonymous property
                        // names go out exactly as written, for example documentId and productos.
                        var content = new StringContent(System.Text.Json.JsonSerializer.Serialize(requestPayload), System.Text.Encoding.UTF8, "application/json");

                        using (var response = await client.PostAsync(endpoint, content))
                        {
                            var responseString = await response.Content.ReadAsStringAsync();
                            if (response.IsSuccessStatusCode)
                            {
                                // Persistir BriteVexDocumentIDPedido en BD propia cuando hay pedido ECP
                                if (request.IdPedido.HasValue && request.IdPedido.Value > 0)
                                {
                                    // A failure to store the document id is only logged. The
                                    // caller still gets the bridge's success body.
                                    try
                                    {
                                        long docIdPedido = 0;
                                        try {
                                            // The documentId name is matched case-sensitively
                                            // here. A body that is not JSON, or that lacks a
                                            // numeric documentId, leaves docIdPedido at 0 and the
                                            // UPDATE is skipped. The empty catch keeps that case
                                            // silent.
                                            var respJson = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(responseString);
                                            if (respJson.TryGetProperty("documentId", out var pdocProp) && pdocProp.TryGetInt64(out var pdoc)) { docIdPedido = pdoc; }
                                        } catch { }
                                        if (docIdPedido > 0)
                                        {
                                            await db.ExecuteAsync(
                                                "UPDATE ECP_Pedidos SET BriteVexDocumentIDPedido = @doc WHERE IdPedido = @id",
                                                new { id = request.IdPedido.Value, doc = docIdPedido });
                                        }
                                    }
                                    catch (Exception exDoc)
                                    {
                                        _logger.LogWarning(exDoc, "CrearPedidoSDK: no se pudo persistir BriteVexDocumentIDPedido para ECP #{Id}", request.IdPedido.Value);
                                    }
                                }

                                // The bridge's JSON is returned unchanged as the response body. If
                                // that body is not valid JSON, Deserialize throws and the outer
                                // catch answers 500 even though the bridge call succeeded.
                                return Ok(System.Text.Json.JsonSerializer.Deserialize<dynamic>(responseString));
                            }
                            else
                            {
                                // The bridge's own status code and raw body are passed through to
                                // the client, prefixed with a short label.
                                return StatusCode((int)response.StatusCode, new { success = false, message = "Error en Bridge: " + responseString });
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Database, HTTP and timeout failures all land here, and the exception message is
                // returned in the response.
                return StatusCode(500, new { success = false, message = "Error de integración SDK: " + ex.Message });
            }
        }

        // Plantas del cliente desde el catálogo local — para el diálogo de edición
        [HttpGet("plantas-cliente/{clienteId}")]
        public async Task<IActionResult> GetPlantasCliente(int clienteId)
        {
            try
            {
                using (var db = new SqlConnection(_connectionStringIbc))
                {
                    // Plants are matched on IdClienteLorlerel and sorted by name. A client without
                    // plants gets an empty JSON array, not a 404.
                    var plantas = await db.QueryAsync<dynamic>(
                        "SELECT IdPlanta, NombrePlanta FROM ECP_CatPlantas WHERE IdClienteLorlerel = @clienteId ORDER BY NombrePlanta",
                        new { clienteId });
                    return Ok(plantas);
                }
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        // Guardar pedido en BD propia — sin SDK
        [HttpPost("guardar-pedido-cliente")]
        public async Task<IActionResult> GuardarPedidoCliente([FromBody] SolicitudPedidoCliente request)
        {
            try
            {
                // Only the raw JSON string is required. BusinessEntityID, Planta and NotasCliente
                // are inserted as sent.
                if (request == null || string.IsNullOrEmpty(request.DetalleJSON))
                    return BadRequest(new { success = false, message = "El pedido está vacío." });

                // BLINDAJE 1: límite de tamaño JSON (1 MB) — evita payloads que tumben la BD o el frontend.
                const int MAX_DETALLE_BYTES = 1024 * 1024; // 1 MB
                // Length counts UTF-16 characters, so the limit is 1,048,576 characters. The
                // message reports it as 1048576 / 1024 = 1024 KB.
                if (request.DetalleJSON.Length > MAX_DETALLE_BYTES)
                    return BadRequest(new { success = false, message = $"El detalle del pedido excede el limite de {MAX_DETALLE_BYTES / 1024} KB. Reduce el numero de partidas." });

                // Runs after the size check but before parsing, so an oversized body is refused
                // even while the warehouse is frozen.
                if (await _inventoryService.IsAlmacenCongeladoAsync(GetSucursalIdFromClaim()))
                    return BadRequest(new { success = false, message = "ALERTA: El almacén principal está CONGELADO por Inventario Físico. Sus pedidos no pueden ser registrados en este momento." });

                // BLINDAJE 3: validar cantidades y precios > 0 en cada item del JSON
                try
                {
                    // The detail may be a bare array of items or an object whose items property
                    // holds them. An object without items gets a 400. Any other root, such as a
                    // string or a number, makes EnumerateArray throw InvalidOperationException,
                    // which the outer catch turns into a 500.
                    using var doc = System.Text.Json.JsonDocument.Parse(request.DetalleJSON);
                    System.Text.Json.JsonElement itemsEl;
                    if (doc.RootElement.ValueKind == System.Text.Json.JsonValueKind.Array)
                        itemsEl = doc.RootElement;
                    else if (!doc.RootElement.TryGetProperty("items", out itemsEl))
                        return BadRequest(new { success = false, message = "Detalle del pedido inválido (sin partidas)." });

                    int partidasIndex = 0;
                    // partidasIndex is 1-based so messages number items the way a user counts
                    // them. Example: a third item with Cantidad 0 returns "La partida #3 (code)
                    // tiene cantidad inválida (0)".
                    foreach (var item in itemsEl.EnumerateArray())
                    {
                        partidasIndex++;
                        decimal cantidad = 0, precio = 0;
                        // Both PascalCase and camelCase keys are accepted. A missing key leaves
                        // the value at 0, which fails the check below. A value that is present but
                        // not a JSON number makes TryGetDecimal throw InvalidOperationException;
                        // that bypasses the JsonException catch and ends as a 500.
                        if (item.TryGetProperty("Cantidad", out var qEl) || item.TryGetProperty("cantidad", out qEl))
                            qEl.TryGetDecimal(out cantidad);
                        if (item.TryGetProperty("PrecioUnitario", out var pEl) || item.TryGetProperty("precioUnitario", out pEl))
                            pEl.TryGetDecimal(out precio);

                        // Codigo is read only to label the error message. It is not required.
                        string codigo = "";
                        if (item.TryGetProperty("Codigo", out var cEl) || item.TryGetProperty("codigo", out cEl))
                            codigo = cEl.GetString() ?? "";

                        // Validation stops at the first bad item, so each request reports at most
                        // one problem.
                        if (cantidad <= 0)
                            return BadRequest(new { success = false, message = $"La partida #{partidasIndex} ({codigo}) tiene cantidad inválida ({cantidad})." });
                        if (precio <= 0)
                            return BadRequest(new { success = false, message = $"La partida #{partidasIndex} ({codigo}) tiene precio unitario inválido ({precio})." });
                    }

                    // An empty array, or an object with an empty items array, passes the loop
                    // without error and is rejected here.
                    if (partidasIndex == 0)
                        return BadRequest(new { success = false, message = "El pedido no contiene partidas." });
                }
                catch (System.Text.Json.JsonException)
                {
                    // Only parse errors in the JSON text become this 400. Other exceptions raised
                    // during the checks reach the outer catch.
                    return BadRequest(new { success = false, message = "El detalle del pedido no es JSON válido." });
                }

                using (var db = new SqlConnection(_connectionStringIbc))
                {
                    // SCOPE_IDENTITY in the same batch returns the id created by this INSERT, and
                    // QuerySingleAsync reads it as the only result. Estatus and FechaPedido are
                    // not listed in the column list.
                    var sql = @"
                    INSERT INTO ECP_Pedidos (BusinessEntityID, Planta, NotasCliente, DetalleJSON, Usuario)
                    VALUES (@BusinessEntityID, @Planta, @NotasCliente, @DetalleJSON, @Usuario);
                    SELECT CAST(SCOPE_IDENTITY() as int);";

                    // The authenticated name is stored. An anonymous caller is recorded as
                    // SISTEMA.
                    var usuario = User.Identity?.Name;
                    int idPedido = await db.QuerySingleAsync<int>(sql, new {
                        request.BusinessEntityID,
                        request.Planta,
                        request.NotasCliente,
                        request.DetalleJSON,
                        Usuario = usuario ?? "SISTEMA"
                    });

                    return Ok(new { success = true, idPedido, message = $"Pedido #{idPedido} registrado correctamente." });
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, message = "Error al guardar pedido: " + ex.Message }); }
        }
        // Facturar pedido — envía las partidas del pedido al Bridge para crear el documento en BriteVex
        // y lo marca como facturado en Bandeja de Pedidos.
        //
        // Nota: la operación no es transaccional — si BriteVex crea el documento pero el UPDATE
        // a ECP_Pedidos falla, el pedido queda pendiente. Se valida la marca facturadoExpress en
        // DetalleJSON antes de procesar.
        [NonAction] // the fuller facturar of PedidosController.Facturar serves this route
        [HttpPost("facturar/{idPedido}")]
        public async Task<IActionResult> FacturarPedido(int idPedido)
        {
            try
            {
                using (var db = new SqlConnection(_connectionStringIbc))
                {
                    // The INNER JOIN means an order whose BusinessEntityID has no
                    // orgBusinessEntity row is reported as not found, the same as a missing order.
                    // NOLOCK applies only to the entity table.
                    var pedido = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT p.IdPedido, p.BusinessEntityID, p.Planta, p.NotasCliente, p.DetalleJSON, p.Estatus,
                           p.BriteVexDocumentIDPedido, p.BriteVexDocumentIDFactura,
                           b.OfficialName AS Cliente
                    FROM ECP_Pedidos p
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON p.BusinessEntityID = b.BusinessEntityID
                    WHERE p.IdPedido = @id", new { id = idPedido });

                    if (pedido == null) return NotFound(new { success = false, message = "Pedido no encontrado." });

                    // The comparison ignores case, so "cancelado" also blocks invoicing. Every
                    // other status, including null, may be invoiced.
                    string? estatus = pedido.Estatus;
                    if (string.Equals(estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase))
                        return BadRequest(new { success = false, message = "No se puede facturar un pedido cancelado." });

                    // A NULL DetalleJSON becomes an empty array, which later fails the no-items
                    // check with a 400.
                    string detalleJson = (string)pedido.DetalleJSON ?? "[]";

                    var items = new List<System.Text.Json.JsonElement>();
                    bool facturadoPrevio = false;
                    try
                    {
                        // Two stored shapes are read: a bare array of items, or an object with
                        // items plus the facturadoExpress flag that an earlier run of this method
                        // writes. The flag is seen only in the object shape, and only when it is
                        // the JSON literal true.
                        var raw = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(detalleJson);

                        if (raw.ValueKind == System.Text.Json.JsonValueKind.Array)
                        {
                            foreach (var item in raw.EnumerateArray()) items.Add(item);
                        }
                        else if (raw.ValueKind == System.Text.Json.JsonValueKind.Object)
                        {
                            if (raw.TryGetProperty("items", out var itemsEl) && itemsEl.ValueKind == System.Text.Json.JsonValueKind.Array)
                                foreach (var item in itemsEl.EnumerateArray()) items.Add(item);
                            if (raw.TryGetProperty("facturadoExpress", out var feEl) && feEl.ValueKind == System.Text.Json.JsonValueKind.True)
                                facturadoPrevio = true;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any parse failure of the stored JSON becomes a 400 carrying the parser's
                        // message.
                        return BadRequest(new { success = false, message = "DetalleJSON inválido: " + ex.Message });
                    }

                    if (facturadoPrevio)
                        return BadRequest(new { success = false, message = "Este pedido ya fue facturado previamente." });

                    if (items.Count == 0)
                        return BadRequest(new { success = false, message = "El pedido no tiene partidas." });

                    // JsonTexto and JsonDecimal receive the candidate key names for each field.
                    // This lets items written with different key spellings map onto the same
                    // ProductoPedidoRobot fields.
                    var productos = new List<ProductoPedidoRobot>();
                    foreach (var item in items)
                    {
                        productos.Add(new ProductoPedidoRobot
                        {
                            Codigo = JsonTexto(item, "codigo", "Codigo", "ProductKey", "clave"),
                            Descripcion = JsonTexto(item, "descripcion", "Descripcion", "Description", "nombre"),
                            Cantidad = JsonDecimal(item, "cantidad", "Cantidad", "qty"),
                            PrecioUnitario = JsonDecimal(item, "precio", "Precio", "PrecioUnitario", "price")
                        });
                    }

                    // Rejected only when no item has a code. Items with an empty code still go to
                    // the lookup below and are dropped there if nothing matches.
                    if (productos.Count == 0 || productos.All(p => string.IsNullOrEmpty(p.Codigo)))
                        return BadRequest(new { success = false, message = "Partidas del pedido sin código identificable." });

                    // Validar códigos contra BriteVex antes de llamar al bridge. Si no existe el producto, falla early.
                    var productosPayload = new List<object>();
                    foreach (var p in productos)
                    {
                        // Unlike CrearPedidoSDK, there is no fallback by description. Items whose
                        // code is not found are skipped without being reported, and productKey
                        // carries the order's own code rather than the catalog key.
                        var sqlProd = @"SELECT TOP 1 ProductID FROM orgProduct WHERE ProductKey = @codigo OR CAST(ProductID AS VARCHAR(50)) = @codigo";
                        var prodId = await db.ExecuteScalarAsync<long?>(sqlProd, new { codigo = p.Codigo });
                        if (prodId.HasValue)
                        {
                            productosPayload.Add(new { productId = prodId.Value, productKey = p.Codigo, productName = p.Descripcion, quantity = p.Cantidad, unitPrice = p.PrecioUnitario });
                        }
                    }

                    if (productosPayload.Count == 0)
                        return BadRequest(new { success = false, message = "Ningún producto del pedido existe en el catálogo de BriteVex." });

                    // Documento origen: el Pedido BriteVex asociado en BD propia.
                    long sourceDocIdPedido = 0;
                    // The cast sits in a try because the column comes back as dynamic. A value
                    // that cannot become long leaves 0, which triggers the fallback below.
                    try
                    {
                        if (pedido.BriteVexDocumentIDPedido != null) sourceDocIdPedido = (long)pedido.BriteVexDocumentIDPedido;
                    } catch {}

                    // Fallback (pedidos legacy sin columna llena): intentar parsear de DetalleJSON.DocumentIdSDK.
                    if (sourceDocIdPedido == 0)
                    {
                        try
                        {
                            // The fallback reads DocumentIdSDK from the object form of
                            // DetalleJSON, either as a number or as numeric text. Example:
                            // "DocumentIdSDK": "12345" gives 12345, while 0, a negative number or
                            // non-numeric text leaves the source id at 0.
                            string detalle = (string)pedido.DetalleJSON ?? "";
                            if (detalle.Length > 0)
                            {
                                var detJson = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(detalle);
                                if (detJson.ValueKind == System.Text.Json.JsonValueKind.Object &&
                                    detJson.TryGetProperty("DocumentIdSDK", out var dEl))
                                {
                                    long parsed = 0;
                                    if (dEl.ValueKind == System.Text.Json.JsonValueKind.Number && dEl.TryGetInt64(out var n)) parsed = n;
                                    else if (dEl.ValueKind == System.Text.Json.JsonValueKind.String && long.TryParse(dEl.GetString(), out var s)) parsed = s;
                                    if (parsed > 0)
                                    {
                                        // The IS NULL condition in the backfill means a value
                                        // already in the column is never overwritten. A failed
                                        // backfill is only logged at Debug level, and invoicing
                                        // continues with the parsed id.
                                        sourceDocIdPedido = parsed;
                                        // Backfill BD propia para próximas facturaciones.
                                        try { await db.ExecuteAsync(
                                            "UPDATE ECP_Pedidos SET BriteVexDocumentIDPedido = @doc WHERE IdPedido = @id AND BriteVexDocumentIDPedido IS NULL",
                                            new { id = idPedido, doc = parsed }); }
                                        catch (Exception exBf) { _logger.LogDebug(exBf, "Backfill BriteVexDocumentIDPedido pedido #{Id} fallo", idPedido); }
                                    }
                                }
                            }
                        }
                        catch (Exception exFb) { _logger.LogDebug(exFb, "Fallback DocumentIdSDK pedido #{Id} fallo", idPedido); }
                    }

                    // documentId is 0 when neither the column nor DetalleJSON gave a source
                    // document. clientId is the order's BusinessEntityID. Module 21, an empty
                    // series and an empty purchase order are fixed for this path.
                    var requestPayload = new {
                        documentId = sourceDocIdPedido,
                        clientId = (int)pedido.BusinessEntityID,
                        moduleId = 21,
                        serie = "",
                        planta = (string)pedido.Planta ?? "",
                        ordenCompra = "",
                        productos = productosPayload
                    };

                    using (var client = _bridgeFactory.Create())
                    {
                        client.Timeout = TimeSpan.FromMinutes(5);

                        var endpoint = "sdk/generar-factura";
                        var content = new StringContent(System.Text.Json.JsonSerializer.Serialize(requestPayload), System.Text.Encoding.UTF8, "application/json");

                        using (var response = await client.PostAsync(endpoint, content))
                        {
                            var responseString = await response.Content.ReadAsStringAsync();
                            // On a bridge error the order row is left untouched, so the same order
                            // can be invoiced again later.
                            if (!response.IsSuccessStatusCode)
                                return StatusCode((int)response.StatusCode, new { success = false, message = "Error en Bridge: " + responseString });

                            // Parsear respuesta del bridge: documentId/docId y folio en la raíz (sin distinguir mayúsculas).
                            long newDocId = 0;
                            string folio = "";
                            try
                            {
                                // Property names are compared without regard to case, and if both
                                // documentId and docId appear, the one listed last wins. A
                                // non-object root makes EnumerateObject throw; that is logged at
                                // Debug level, newDocId stays 0, and the method still goes on to
                                // mark the order.
                                var root = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(responseString);
                                foreach (var prop in root.EnumerateObject())
                                {
                                    if (prop.Name.Equals("documentId", StringComparison.OrdinalIgnoreCase) ||
                                        prop.Name.Equals("docId", StringComparison.OrdinalIgnoreCase))
                                    {
                                        if (prop.Value.TryGetInt64(out var n)) newDocId = n;
                                    }
                                    else if (prop.Name.Equals("folio", StringComparison.OrdinalIgnoreCase))
                                    {
                                        // A numeric folio is kept as its JSON text, so 1234
                                        // becomes "1234".
                                        folio = prop.Value.ValueKind == System.Text.Json.JsonValueKind.String ? (prop.Value.GetString() ?? "") : prop.Value.ToString();
                                    }
                                }
                            }
                            catch (Exception exPa) { _logger.LogDebug(exPa, "No se pudo extraer documentId del response bridge (pedido #{Id})", idPedido); }

                            // Copia ReceptorUsoCFDI del cliente al documento recién creado si difiere.
                            if (newDocId > 0)
                            {
                                try {
                                    // The update applies only when the customer has a non-empty
                                    // value that differs from the document's. ISNULL makes a NULL
                                    // on the document count as different. When the values already
                                    // match, no rows are touched.
                                    await db.ExecuteAsync(@"
                                        UPDATE c
                                        SET    c.ReceptorUsoCFDI = oc.ReceptorUsoCFDI
                                        FROM   docDocumentCFD c
                                        INNER JOIN docDocument d ON d.DocumentID = c.DocumentID
                                        INNER JOIN orgCustomer oc ON oc.BusinessEntityID = d.BusinessEntityID
                                        WHERE  c.DocumentID = @docId
                                          AND  oc.ReceptorUsoCFDI IS NOT NULL
                                          AND  oc.ReceptorUsoCFDI <> ''
                                          AND  ISNULL(c.ReceptorUsoCFDI, '') <> oc.ReceptorUsoCFDI",
                                        new { docId = newDocId });
                                }
                                catch (Exception exUPost) { _logger.LogWarning(exUPost, "Patch UsoCFDI fallo post-creacion doc #{Doc} pedido #{Id} — timbrado puede fallar con CFDI40161", newDocId, idPedido); }
                            }

                            // Marcar pedido como facturado.
                            try
                            {
                                // The detail is rewritten into the object form even when it was
                                // stored as an array, so the facturadoExpress check above finds
                                // the flag next time. Only items, the flag and docAnteriorId are
                                // kept; any other property of the old object, such as
                                // DocumentIdSDK, is dropped.
                                var nuevoDetalle = new {
                                    items = items.Select(i => System.Text.Json.JsonSerializer.Deserialize<dynamic>(i.GetRawText())).ToList(),
                                    facturadoExpress = true,
                                    docAnteriorId = newDocId
                                };

                                // The note line is appended after CR LF, and LEFT cuts the result
                                // to 500 characters, keeping the start. Once the notes reach 500
                                // characters, new marks no longer appear. This update also runs
                                // when newDocId is 0, recording document 0.
                                const string sqlAction = @"
                                    UPDATE ECP_Pedidos
                                    SET DetalleJSON = @json,
                                        BriteVexDocumentIDFactura = @doc,
                                        NotasCliente = LEFT(ISNULL(NotasCliente,'') + CHAR(13)+CHAR(10) + 'Facturado: doc #' + CAST(@doc AS VARCHAR(20)), 500)
                                    WHERE IdPedido = @id";

                                await db.ExecuteAsync(sqlAction, new {
                                    id = idPedido,
                                    doc = newDocId,
                                    json = System.Text.Json.JsonSerializer.Serialize(nuevoDetalle)
                                });
                            }
                            catch (Exception exUpd)
                            {
                                _logger.LogWarning(exUpd, "Factura creada (doc #{Doc}) pero falló UPDATE de marca FB.EXPRESS en pedido #{Id}", newDocId, idPedido);
                            }

                            // Success is returned whenever the bridge accepted the request,
                            // whether or not the UsoCFDI patch and the marking UPDATE succeeded.
                            return Ok(new { success = true, documentId = newDocId, folio = folio, message = "Pedido facturado. Documento nuevo creado en BriteVex." });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, message = "Error al facturar pedido: " + ex.Message });
            }
        }

        // Actualizar estatus del pedido
        // ==================== ACTUALIZAR ESTATUS + EMAIL CLIENTE ====================
        [HttpPost("actualizar-estatus-pedido")]
        public async Task<IActionResult> ActualizarEstatusPedido([FromBody] ActualizarEstatusPedidoRequest request)
        {
            // Changes the status, stamps the matching date column, optionally appends the folio to
            // the notes and writes a history row, all inside one transaction. After the commit,
            // and outside the transaction, it sends a customer email for EN RUTA and ENTREGADO.
            using (var db = new SqlConnection(_connectionStringIbc))
            {
                // The connection is opened explicitly because BeginTransactionAsync needs an open
                // connection. Every command below passes tx so it joins that transaction.
                await db.OpenAsync();
                using var tx = await db.BeginTransactionAsync();

                // These four values are filled inside the try but are used for the email after the
                // transaction block, so they are declared out here.
                string emailCliente = "";
                string nombreCliente = "";
                string planta = "";
                string anterior = "";

                try
                {
                    var pedidoMeta = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT p.Estatus AS Anterior, p.BusinessEntityID, b.OfficialName AS Cliente, p.Planta,
                           ISNULL(m.BusinessEntityEmail, '') AS Email
                    FROM ECP_Pedidos p
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON p.BusinessEntityID = b.BusinessEntityID
                    LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON m.BusinessEntityID = p.BusinessEntityID
                    WHERE p.IdPedido = @id", new { id = request.IdPedido }, transaction: tx);

                    // When the order is not found, all four values stay empty. The UPDATE and
                    // history INSERT still run, the history row records an empty previous status,
                    // and no email is sent.
                    if (pedidoMeta != null)
                    {
                        anterior = pedidoMeta.Anterior as string ?? "";
                        nombreCliente = pedidoMeta.Cliente as string ?? "";
                        planta = pedidoMeta.Planta as string ?? "";
                        try { emailCliente = pedidoMeta.Email as string ?? ""; } catch { }
                    }

                    // Only these four exact spellings, accents and case included, stamp a date
                    // column; any other status, such as CREADO, updates Estatus alone. Example:
                    // "EN RUTA" adds ", FechaEnRuta = GETDATE()" to the statement.
                    string push = request.Estatus switch
                    {
                        "EN PREPARACIÓN" => "FechaEnPreparacion",
                        "EN RUTA"        => "FechaEnRuta",
                        "ENTREGADO"      => "FechaEntregado",
                        "CANCELADO"      => "FechaCancelado",
                        _                => null
                    };

                    string upd = "UPDATE ECP_Pedidos SET Estatus = @Estatus";
                    // The column name spliced into the SQL comes only from the fixed values of the
                    // switch above. The status and folio go in as parameters.
                    if (push != null) upd += $", {push} = GETDATE()";
                    // The folio is added as a new line of the notes, and LEFT keeps the first 500
                    // characters.
                    if (!string.IsNullOrEmpty(request.Folio))
                        upd += ", NotasCliente = LEFT(ISNULL(NotasCliente,'') + CHAR(13)+CHAR(10)+'Folio BriteVex: ' + @Folio, 500)";
                    upd += " WHERE IdPedido = @IdPedido";

                    await db.ExecuteAsync(upd, new { request.IdPedido, request.Estatus, Folio = request.Folio }, transaction: tx);

                    // The history row is written in the same transaction as the status change, so
                    // either both are stored or neither is.
                    await db.ExecuteAsync(@"
                    INSERT INTO ECP_PedidoEstadoHistorial (IdPedido, EstatusAnterior, EstatusNuevo, UsuarioCambio)
                    VALUES (@IdPedido, @Anterior, @Nuevo, @Usuario)",
                        new { IdPedido = request.IdPedido, Anterior = anterior, Nuevo = request.Estatus, Usuario = User.Identity?.Name ?? "sistema" }, transaction: tx);

                    await tx.CommitAsync();
                }
                catch (Exception ex)
                {
                    // Rollback is attempted on any failure, and its own errors are swallowed so
                    // the response carries the original exception's message.
                    try { await tx.RollbackAsync(); } catch { }
                    return StatusCode(500, new { success = false, message = ex.Message });
                }

                var st = request.Estatus ?? "";
                // The email runs only after a successful commit, and only for EN RUTA or ENTREGADO
                // with a known address. Its failures are logged and never change the success
                // response.
                if (!string.IsNullOrEmpty(emailCliente) && (st == "EN RUTA" || st == "ENTREGADO"))
                {
                    try
                    {
                        // The sender is the first active account returned by GetAccountsAsync.
                        // With no active account, the email is skipped with a warning.
                        var account = (await _emailService.GetAccountsAsync()).FirstOrDefault(a => a.IsActive);
                        if (account != null)
                        {
                            string subject = st == "EN RUTA"
                                ? $"Tu pedido #{request.IdPedido} va en camino"
                                : $"Tu pedido #{request.IdPedido} fue entregado";
                            // The customer name and plant are HTML-encoded. The status text needs
                            // no encoding because at this point it can only be one of two fixed
                            // values; it also selects the badge colors.
                            string html = $"<div style='font-family:Inter,Arial,sans-serif;color:#1a1a1a'>" +
                                            $"<h3 style='color:#0d6efd;margin:0 0 12px;'>Actualización de tu pedido</h3>" +
                                            $"<p>Hola <b>{System.Net.WebUtility.HtmlEncode(nombreCliente)}</b>,</p>" +
                                            $"<p>Tu pedido <b>#{request.IdPedido}</b>{(string.IsNullOrEmpty(planta) ? "" : " (" + System.Net.WebUtility.HtmlEncode(planta) + ")")} ahora está en estatus " +
                                            $"<span style='display:inline-block;padding:2px 10px;border-radius:12px;background:{(st == "EN RUTA" ? "#fff3cd;color:#664d03" : "#d1e7dd;color:#0f5132")};font-weight:600;'>{st}</span></p>" +
                                            $"<p style='color:#6c757d;font-size:0.9rem;'>Consulta el progreso completo en tu portal Enlace Comercial Pro.</p>" +
                                            $"</div>";
                            // An empty string and the HTML body are passed as the two content
                            // arguments.
                            await _emailService.SendEmailAsync(account.AccountId, emailCliente, subject, "", html);
                            _logger.LogInformation("Email pedido #{Id} enviado a {Email} (estatus={St})", request.IdPedido, emailCliente, st);
                        }
                        else
                        {
                            _logger.LogWarning("Email pedido #{Id} no enviado: sin cuenta SMTP activa", request.IdPedido);
                        }
                    }
                    catch (Exception exEmail)
                    {
                        _logger.LogWarning(exEmail, "Email pedido #{Id} no enviado", request.IdPedido);
                    }
                }

                return Ok(new { success = true });
            }
        }

        // ==================== TIMELINE ====================
        [HttpGet("timeline/{idPedido}")]
        public async Task<IActionResult> GetTimeline(int idPedido)
        {
            try
            {
                using (var db = new SqlConnection(_connectionStringIbc))
                {
                    // Returns the order's date columns along with its full history, oldest change
                    // first. An order with no history rows gets an empty list; a missing order
                    // gets a 404.
                    var pedido = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT IdPedido, Estatus, FechaPedido, FechaEnPreparacion, FechaEnRuta, FechaEntregado, FechaCancelado,
                           NotasCliente, Planta
                    FROM ECP_Pedidos WHERE IdPedido = @id", new { id = idPedido });

                    if (pedido == null) return NotFound(new { success = false, message = "Pedido no encontrado." });

                    var hist = (await db.QueryAsync<dynamic>(@"
                    SELECT EstatusAnterior, EstatusNuevo, FechaCambio, UsuarioCambio
                    FROM ECP_PedidoEstadoHistorial
                    WHERE IdPedido = @id
                    ORDER BY FechaCambio ASC", new { id = idPedido })).ToList();

                    return Ok(new { success = true, pedido, historial = hist });
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, message = ex.Message }); }
        }

        // ==================== ACTUALIZAR DETALLE (NOTAS + ITEMS) ====================
        [HttpPost("actualizar-detalle-pedido")]
        public async Task<IActionResult> ActualizarDetallePedido([FromBody] ActualizarDetallePedidoRequest request)
        {
            try
            {
                using (var db = new SqlConnection(_connectionStringIbc))
                {
                    // DetalleJSON is stored as sent, with none of the checks GuardarPedidoCliente
                    // applies. The affected-row count is not read, so an unknown IdPedido still
                    // answers success. Whatever is saved here is what FacturarPedido and
                    // ReplicarPedido later parse, including any facturadoExpress flag.
                    await db.ExecuteAsync(
                        "UPDATE ECP_Pedidos SET DetalleJSON = @DetalleJSON WHERE IdPedido = @IdPedido",
                        new { request.IdPedido, request.DetalleJSON });

                    return Ok(new { success = true });
                }
            }
            catch (Exception ex) { return StatusCode(500, new { success = false, message = ex.Message }); }
        }

        // Replicar pedido existente como uno NUEVO en estatus CREADO.
        // Lee DetalleJSON + NotasCliente + Planta del pedido origen y crea copia con FechaPedido=GETDATE().
        // El original queda intacto.
        [HttpPost("replicar/{idPedido}")]
        public async Task<IActionResult> ReplicarPedido(int idPedido)
        {
            // Ids of zero or below are rejected before a connection is opened.
            if (idPedido <= 0)
                return BadRequest(new { success = false, message = "IdPedido invalido." });

            try
            {
                using var db = new SqlConnection(_connectionStringIbc);
                // The source order is read without a join or a status filter, so any existing row
                // can be copied.
                var origen = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT IdPedido, BusinessEntityID, Planta, NotasCliente, DetalleJSON, Usuario, Total
                    FROM ECP_Pedidos WHERE IdPedido = @id", new { id = idPedido });

                if (origen == null)
                    return NotFound(new { success = false, message = "Pedido origen no encontrado." });

                // Normalizar DetalleJSON: un arreglo se copia tal cual; de un objeto solo se conservan los items.
                string detalleJson = (string)origen.DetalleJSON ?? "[]";
                string detalleLimpio;
                try
                {
                    // An object-shaped detail keeps only its items. This drops facturadoExpress
                    // and docAnteriorId, so the copy can be invoiced again. An unparsable detail,
                    // or any other root, becomes an empty array.
                    var parsed = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(detalleJson);
                    if (parsed.ValueKind == System.Text.Json.JsonValueKind.Array)
                    { detalleLimpio = detalleJson; }
                    else if (parsed.ValueKind == System.Text.Json.JsonValueKind.Object &&
                             parsed.TryGetProperty("items", out var itemsEl) &&
                             itemsEl.ValueKind == System.Text.Json.JsonValueKind.Array)
                    {
                        detalleLimpio = System.Text.Json.JsonSerializer.Serialize(new { items = System.Text.Json.JsonSerializer.Deserialize<dynamic>(itemsEl.GetRawText()) });
                    }
                    else { detalleLimpio = "[]"; }
                }
                catch { detalleLimpio = "[]"; }

                // Notas del pedido origen sin las marcas de folio, facturación y entrega; se antepone la trazabilidad.
                string notasOriginales = string.Join("\n", ((string)origen.NotasCliente ?? "")
                    .Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                    .Where(l => !l.StartsWith("Folio BriteVex:", StringComparison.OrdinalIgnoreCase)
                             && !l.StartsWith("Facturado:", StringComparison.OrdinalIgnoreCase)
                             && !l.StartsWith("Entrega BriteVex:", StringComparison.OrdinalIgnoreCase)));
                // Example: order 15 with the notes "Urgente", CR LF, "Facturado: doc #77" splits
                // into two lines, drops the second and yields "Replicado de pedido #15", LF,
                // "Urgente". Blank lines are discarded by RemoveEmptyEntries, and the kept lines
                // are joined with LF only.
                string prefijo = $"Replicado de pedido #{idPedido}";
                string notasNuevas = string.IsNullOrWhiteSpace(notasOriginales)
                    ? prefijo
                    : $"{prefijo}\n{notasOriginales}";
                // Substring keeps the first 500 characters, the same limit the LEFT(…, 500)
                // expressions above apply to notes.
                if (notasNuevas.Length > 500) notasNuevas = notasNuevas.Substring(0, 500);

                string usuario = User.Identity?.Name ?? "sistema";

                // The copy always starts as CREADO with the current time and carries over the
                // source's client, plant and Total. SCOPE_IDENTITY in the same batch yields the
                // new id.
                const string sql = @"
                    INSERT INTO ECP_Pedidos
                        (BusinessEntityID, Planta, Estatus, NotasCliente, DetalleJSON, Usuario, FechaPedido, Total)
                    VALUES
                        (@BusinessEntityID, @Planta, 'CREADO', @NotasCliente, @DetalleJSON, @Usuario, GETDATE(), @Total);
                    SELECT CAST(SCOPE_IDENTITY() AS INT);";

                // A NULL Total on the source becomes 0 in the copy.
                int nuevoId = await db.ExecuteScalarAsync<int>(sql, new
                {
                    BusinessEntityID = (int)origen.BusinessEntityID,
                    Planta = (string)origen.Planta ?? "",
                    NotasCliente = notasNuevas,
                    DetalleJSON = detalleLimpio,
                    Usuario = usuario,
                    Total = (decimal)(origen.Total ?? 0m)
                });

                // Registrar primer estatus en historial
                try
                {
                    // A failure here is only logged. The copy already exists, so the response
                    // still reports its new id.
                    await db.ExecuteAsync(@"
                        INSERT INTO ECP_PedidoEstadoHistorial (IdPedido, EstatusAnterior, EstatusNuevo, UsuarioCambio, Notas)
                        VALUES (@id, NULL, 'CREADO', @usr, @notas)",
                        new { id = nuevoId, usr = usuario, notas = $"Replicado de pedido #{idPedido}" });
                }
                catch (Exception exH)
                {
                    _logger.LogWarning(exH, "No se pudo registrar historial de replica para pedido #{Id}", nuevoId);
                }

                return Ok(new { success = true, idPedidoNuevo = nuevoId, message = $"Pedido replicado como #{nuevoId}." });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "ReplicarPedido #{Id} fallo", idPedido);
                return StatusCode(500, new { success = false, message = "Error replicando pedido: " + ex.Message });
            }
        }


        // ==================== VISION: EXTRAER PRODUCTOS DE IMAGEN ====================
        // Recibe un multipart/form-data con la foto del pedido (orden de compra, captura de WhatsApp,
        // tabla de portal externo, etc.). Envía la imagen al servicio de IA con visión para que
        // interprete el contenido y retorne la lista JSON de productos {nombre, cantidad, unidad, codigo}.
        // La API key vive en el servidor; no se expone al frontend.
        private static readonly string VISION_PROMPT_EXTRAER =
            "Analiza esta imagen que contiene un listado de productos (puede ser una orden de compra, un pedido por WhatsApp, una tabla de un portal de compras como ValroVan, una foto de inventario, etc.). Extrae UNICAMENTE los renglones que son productos. Para cada producto identifica:\n" +
            "- nombre: la descripcion del producto (ej. 'BLUEBERRY', 'CAMARON 21/25 CONGELADO', 'HAMBURGUESA SIRLOIN PERFECT CHOICE 6 OZ.')\n" +
            "- cantidad: numero entero o decimal (ej. 3, 1.5, 10)\n" +
            "- unidad: KG, PZA, PAQ, LT, CJA, BOLSA, etc. Si no se ve, devuelve cadena vacia.\n" +
            "- codigo: codigo de producto si la imagen lo muestra (ej. '17052012'); si no, cadena vacia.\n\n" +
            "IGNORA columnas o filas de metadata: hospital, centro, fecha de pedido, fecha de entrega, folio del documento, numero de posicion, RFC, direccion, encabezados de columna, totales, subtotales, condiciones de pago, observaciones, telefonos. NO inventes productos que no estan en la imagen. Si la imagen NO contiene un listado de productos identificable, devuelve un array vacio: []. \n" +
            "RESPONDE EXCLUSIVAMENTE CON JSON VALIDO, sin texto antes ni despues, sin bloques markdown. Formato exacto:\n" +
            "[{\"nombre\":\"...\",\"cantidad\":N,\"unidad\":\"...\",\"codigo\":\"...\"}, ...]";

        /// <summary>
        /// Reads an uploaded image and checks its size, declared type and leading bytes. It then
        /// sends the image with the fixed prompt to the IAIService vision call and turns the
        /// returned JSON array into {nombre, cantidad, unidad, codigo} items. clienteId is only
        /// logged and echoed back. Bad uploads get 400, bad AI replies 502 and local failures 500.
        /// </summary>
        [HttpPost("vision-extraer")]
        [RequestSizeLimit(20_000_000)] // ~20MB
        public async Task<IActionResult> VisionExtraer([FromForm] Microsoft.AspNetCore.Http.IFormFile imagen, [FromForm] int? clienteId = null)
        {
            if (imagen == null || imagen.Length == 0)
                return BadRequest(new { success = false, message = "Sin imagen." });

            // RequestSizeLimit bounds the whole multipart body. This check bounds the file itself
            // at the same 20,000,000 bytes.
            if (imagen.Length > 20_000_000)
                return BadRequest(new { success = false, message = "Imagen mayor a 20MB no soportada por Vision inline." });

            // The type comes from the Content-Type the client declared, lowercased. A false result
            // from IsValidImageMagic further down rejects the upload before any AI call.
            var mime = (imagen.ContentType ?? "").ToLowerInvariant();
            if (!mime.StartsWith("image/"))
                return BadRequest(new { success = false, message = "El archivo no es una imagen (Content-Type: " + mime + ")." });

            // Leer bytes de la imagen.
            byte[] imagenBytes;
            try
            {
                // The whole file is buffered in memory, up to the 20 MB limit, because the vision
                // call takes a byte array.
                using var ms = new System.IO.MemoryStream();
                await imagen.CopyToAsync(ms);
                imagenBytes = ms.ToArray();
            }
            catch (Exception exR)
            {
                _logger.LogError(exR, "[Vision] Fallo al leer bytes de la imagen.");
                return StatusCode(500, new { success = false, message = "No se pudo leer la imagen: " + exR.Message });
            }

            // Validación defensiva: magic bytes de imagen antes de llamar al servicio.
            if (!IsValidImageMagic(imagenBytes, mime))
                return BadRequest(new { success = false, message = "Magic bytes no coinciden con " + mime + ". Posible archivo corrupto o renombrado." });

            try
            {
                // The service is resolved from the request's services. If IAIService is not
                // registered, GetRequiredService throws and the outer catch answers 500.
                var ai = HttpContext.RequestServices.GetRequiredService<IAIService>();
                var raw = await ai.GetVisionCompletionAsync(VISION_PROMPT_EXTRAER, imagenBytes, mime);

                // A blank reply, or one starting with "Error" in any case, is treated as a failure
                // text from the service and returned with 502.
                if (string.IsNullOrWhiteSpace(raw) || raw.StartsWith("Error", StringComparison.OrdinalIgnoreCase))
                {
                    _logger.LogWarning("[Vision] AI devolvio error o vacio: {Raw}", raw);
                    return StatusCode(502, new { success = false, message = raw ?? "AI devolvio vacio.", provider = "tesseract" });
                }

                // Limpiar fences ```json ... ``` si la respuesta los trae.
                var clean = raw.Trim();
                // Example: a reply made of a fence line, a newline, [ ... ], a newline and a
                // closing fence loses everything up to the first newline, then the trailing
                // backticks, and TrimEnd leaves just [ ... ]. A fenced reply with no newline keeps
                // its opening fence and fails parsing below.
                if (clean.StartsWith("```"))
                {
                    var start = clean.IndexOf('\n');
                    if (start > 0) clean = clean.Substring(start + 1);
                    if (clean.EndsWith("```")) clean = clean.Substring(0, clean.Length - 3).TrimEnd();
                }

                // Parse defensivo: si el parse falla, devolver el raw para que el front muestre lo que llegó.
                try
                {
                    using var doc = System.Text.Json.JsonDocument.Parse(clean);
                    // A valid JSON object or scalar is not treated as an error. The call succeeds
                    // with an empty list and a warning, and the raw reply is not returned.
                    if (doc.RootElement.ValueKind != System.Text.Json.JsonValueKind.Array)
                        return Ok(new { success = true, productos = new object[] { }, warning = "Vision no devolvio array; respuesta cruda omitida." });

                    // cantidad defaults to 1 when it is missing or not a number, and items with a
                    // blank nombre are dropped. A nombre, unidad or codigo that is neither a
                    // string nor null makes GetString throw InvalidOperationException, which the
                    // outer catch reports as 500. ToList runs while the JsonDocument is still in
                    // scope.
                    var productos = doc.RootElement.EnumerateArray().Select(el => new
                    {
                        nombre = el.TryGetProperty("nombre", out var n) ? (n.GetString() ?? "") : "",
                        cantidad = el.TryGetProperty("cantidad", out var q) && q.ValueKind == System.Text.Json.JsonValueKind.Number ? q.GetDecimal() : 1m,
                        unidad = el.TryGetProperty("unidad", out var u) ? (u.GetString() ?? "") : "",
                        codigo = el.TryGetProperty("codigo", out var c) ? (c.GetString() ?? "") : ""
                    }).Where(p => !string.IsNullOrWhiteSpace(p.nombre)).ToList();

                    _logger.LogInformation("[Vision] Extraidas {Count} partidas para clienteId={Cid}", productos.Count, clienteId);
                    return Ok(new { success = true, productos, count = productos.Count, clienteId });
                }
                catch (System.Text.Json.JsonException jsonEx)
                {
                    // Invalid JSON returns 502, with the cleaned text in raw so the caller can
                    // show what came back.
                    _logger.LogError(jsonEx, "[Vision] Fallo parse JSON. Raw: {Raw}", clean);
                    return StatusCode(502, new { success = false, message = "Respuesta de Vision no es JSON valido: " + jsonEx.Message, raw = clean, provider = "tesseract" });
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[Vision] Excepcion no manejada.");
                return StatusCode(500, new { success = false, message = ex.Message });
            }
        }

    }
}
