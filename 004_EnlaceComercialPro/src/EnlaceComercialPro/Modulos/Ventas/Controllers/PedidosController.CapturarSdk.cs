/*
 * Captures a customer order by posting a resolved payload to the bridge's capturar-sdk endpoint
 * and then linking the resulting document to the stored order. The request first passes line
 * validation, permission checks and a warehouse-freeze check, and then opens one SQL connection
 * that carries every order read and per-order lock. An existing order is checked for customer,
 * cancellation and document links under an edit lock. A capture with no order is deduplicated by
 * payload hash, using the memory cache and a lock held on a second connection that the finally
 * block always releases. Product codes are resolved to catalog IDs, an earlier EN_CURSO attempt
 * may be recovered from orphan documents, and on success the bridge's documentId is linked with
 * retries before the raw reply is cached and returned.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Threading.Tasks;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Services.Security;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
   // ── Controller ────────────────────────────────────────────────────────────
   public partial class PedidosController : ControllerBase
   {
      // ──────────────────────────────────────────────────────────────────────────
      //  POST /api/pedidos/capturar-sdk — REST al Bridge
      //  Body JSON: SolicitudPedidoRobot.
      //  Llama al endpoint /capturar-sdk del bridge con el pedido ya resuelto y
      //  reenvía su respuesta tal cual (y la persiste si viene success:true).
      // ──────────────────────────────────────────────────────────────────────────
      [HttpPost("capturar-sdk")]
      public async Task<IActionResult> CapturarSdk([FromBody] SolicitudPedidoRobot request)
      {
         // The user name falls back to "anon" and becomes part of the cache key, so identical
         // payloads sent by different users never share a cached reply.
         var usuario = User.Identity?.Name ?? "anon";
         // Both are declared outside the try so that the finally block can reach them on every
         // return path. candadoPayload is set only after the payload lock is acquired, so the
         // finally block releases only a lock that is actually held.
         SqlConnection connCandadoPayload = null;
         string candadoPayload = null;
         try
         {
            // The inner try turns any unexpected exception into a JSON 504 or 500 reply, while the
            // outer try/finally exists only to clean up the payload lock.
            try
            {
               // A null request or an empty product list is rejected before any database or bridge
               // work is done.
               if (request == null || request.Productos == null || request.Productos.Count == 0)
                  return BadRequest(new { success = false, message = "El pedido no tiene productos." });

               // Every line is validated before anything is resolved, so a single bad line rejects
               // the whole order. Lines whose code and description are both blank are skipped here
               // and again in the resolution loop, so trailing empty rows are tolerated.
               foreach (var p in request.Productos)
               {
                  if (p == null)
                     return BadRequest(new { success = false, message = "Hay un renglón de producto vacío." });
                  if (string.IsNullOrWhiteSpace(p.Codigo) && string.IsNullOrWhiteSpace(p.Descripcion))
                     continue;

                  // The label used in error messages is the trimmed code when present, otherwise
                  // the description, cut to 60 characters. A line that has only a description gets
                  // that description as its label and then fails the missing-code check just
                  // below.
                  var etiqueta = string.IsNullOrWhiteSpace(p.Codigo) ? (p.Descripcion ?? "").Trim() : p.Codigo.Trim();
                  if (etiqueta.Length > 60)
                     etiqueta = etiqueta.Substring(0, 60);

                  if (string.IsNullOrWhiteSpace(p.Codigo))
                     return BadRequest(new { success = false, message = "El producto '" + etiqueta + "' no tiene código." });
                  // Quantity must be strictly positive and price may be zero but not negative. The
                  // discount is a percentage with both ends allowed, so 100 passes and 100.5 is
                  // rejected.
                  if (p.Cantidad <= 0m)
                     return BadRequest(new { success = false, message = "La cantidad del producto '" + etiqueta + "' debe ser mayor a cero." });
                  if (p.PrecioUnitario < 0m)
                     return BadRequest(new { success = false, message = "El precio del producto '" + etiqueta + "' no puede ser negativo." });
                  if (p.Descuento < 0m || p.Descuento > 100m)
                     return BadRequest(new { success = false, message = "El descuento del producto '" + etiqueta + "' debe estar entre 0 y 100." });
               }

               // Both permission checks return a bare 403 with no JSON body, unlike the other
               // rejections.
               if (EsClienteExterno())
                  return Forbid();
               if (!ClientePermitido(request.ClienteId))
                  return Forbid();

               // The freeze check uses the branch from the user's claim, not the DepotId in the
               // request.
               if (await _inventoryService.IsAlmacenCongeladoAsync(GetSucursalIdFromClaim()))
                  return BadRequest(new { success = false, message = "El almacén está congelado por inventario; no se pueden capturar pedidos." });

               // conn lives for the whole request. Because candados is declared after conn, the
               // language disposes candados first and conn afterwards.
               using var conn = new SqlConnection(_connectionString);
               await conn.OpenAsync();
               await using var candados = new CandadosSesion(conn, _logger);

               // documentId 0 means create a new document and a positive value means edit an
               // existing one. moduloDoc is filled only in edit mode, from the existing document.
               long documentId = request.DocumentId ?? 0;
               int? moduloDoc = null;

               // AdquirirCandadoAsync's result is recorded in candados through Anotar, and a
               // negative value from Anotar means another session holds the order, giving a 409.
               if (request.IdPedido.HasValue && request.IdPedido.Value > 0)
               {
                  var recursoPedido = $"pedido-edicion:{request.IdPedido.Value}";
                  if (candados.Anotar(recursoPedido, await AdquirirCandadoAsync(conn, recursoPedido)) < 0)
                     return StatusCode(409, new { success = false, message = "El pedido se está procesando en otra sesión. Intente de nuevo." });

                  // pedido is dynamic, so its fields are read by name and converted with
                  // Convert.ToInt64, and a null DocumentId or FacturaDocumentId counts as 0.
                  dynamic pedido = await LeerPedidoSdkAsync(conn, request.IdPedido.Value);
                  if (pedido == null)
                     return NotFound(new { success = false, message = "Pedido no encontrado." });

                  // The customer is checked twice, once for the request's ClienteId and once for
                  // the order's stored customer, and the two must then be equal.
                  long clientePedido = Convert.ToInt64(pedido.ClienteId);
                  if (!ClientePermitido(clientePedido))
                     return Forbid();
                  if (clientePedido != request.ClienteId)
                     return StatusCode(409, new { success = false, message = "El cliente del pedido no coincide con el de la solicitud." });
                  // The status is passed through CanonEstatusPedido before the ordinal comparison
                  // against "CANCELADO".
                  if (string.Equals(CanonEstatusPedido((string)pedido.Estatus), "CANCELADO", StringComparison.Ordinal))
                     return StatusCode(409, new { success = false, message = "El pedido está cancelado." });

                  // In create mode an order that is already linked to a document is sent back to
                  // editing, and an order that is already invoiced is refused outright.
                  if (documentId == 0)
                  {
                     long docExistente = pedido.DocumentId == null ? 0L : Convert.ToInt64(pedido.DocumentId);
                     long facturaExistente = pedido.FacturaDocumentId == null ? 0L : Convert.ToInt64(pedido.FacturaDocumentId);
                     if (docExistente > 0)
                        return StatusCode(409, new { success = false, message = $"El pedido ya tiene el documento {docExistente}; use la edición." });
                     if (facturaExistente > 0)
                        return StatusCode(409, new { success = false, message = "El pedido ya fue facturado." });
                  }

                  // In edit mode the requested document must match the order's DocumentId when one
                  // is set, the order must not be invoiced, and the document must equal the
                  // order's DocumentIdSdk.
                  if (documentId > 0)
                  {
                     long docPedido = pedido.DocumentId == null ? 0L : Convert.ToInt64(pedido.DocumentId);
                     long facturaPedido = pedido.FacturaDocumentId == null ? 0L : Convert.ToInt64(pedido.FacturaDocumentId);
                     if (docPedido > 0 && docPedido != documentId)
                        return StatusCode(409, new { success = false, message = $"El pedido está ligado al documento {docPedido}, no al solicitado." });
                     if (facturaPedido > 0)
                        return StatusCode(409, new { success = false, message = "El pedido ya fue facturado; no se puede editar." });

                     // When DocumentIdSdk is missing, a legacy lookup by FolioSdk and customer is
                     // tried, and its result is stored only if it equals the requested document.
                     // For example, a request for 5012 with a legacy result of 5012 is saved and
                     // passes the check, while a legacy result of 4999 leaves docSdk at 0 and
                     // returns 409.
                     long docSdk = pedido.DocumentIdSdk == null ? 0L : Convert.ToInt64(pedido.DocumentIdSdk);
                     if (docSdk <= 0)
                     {
                        long docLegacy = await DocumentIdSdkLegacyValidoAsync(conn, request.IdPedido.Value, (string)pedido.FolioSdk, clientePedido);
                        if (docLegacy > 0 && docLegacy == documentId)
                        {
                           await GuardarDocumentIdSdkAsync(conn, request.IdPedido.Value, docLegacy);
                           docSdk = docLegacy;
                        }
                     }

                     if (docSdk != documentId)
                        return StatusCode(409, new { success = false, message = $"El documento {documentId} no pertenece a este pedido." });

                     // The document itself must exist and belong to the order's customer, and its
                     // ModuleID then overrides any module sent in the request.
                     var doc = await LeerDocLorlerelAsync(conn, documentId);
                     if (doc == null)
                        return StatusCode(409, new { success = false, message = $"El documento {documentId} no existe." });
                     if (doc.BusinessEntityID != clientePedido)
                        return StatusCode(409, new { success = false, message = $"El documento {documentId} pertenece a otro cliente." });

                     moduloDoc = doc.ModuleID;
                  }
               }
               else if (documentId > 0)
               {
                  // A documentId sent without an IdPedido is rejected, because editing always
                  // needs an order.
                  return BadRequest(new { success = false, message = "Para editar un documento se requiere el pedido." });
               }

               // The module comes first from the existing document, then from the request, then
               // from ModuloPedidoAsync. It is validated only when creating a document and is
               // written back into the request before hashing and building the payload.
               int moduloId = moduloDoc ?? request.ModuleId ?? await ModuloPedidoAsync(conn);
               if (documentId == 0)
               {
                  var errorModulo = await ValidarModuloPedidoSdkAsync(conn, moduloId);
                  if (errorModulo != null)
                     return BadRequest(new { success = false, message = errorModulo });
               }
               request.ModuleId = moduloId;

               // Deduplication applies only to captures that have neither an order nor a document.
               // The cache key also includes HuellaConexion of the connection string, so the same
               // payload sent to another database misses the cache, and a hit returns the stored
               // bridge reply as raw JSON.
               string cacheKey = null;
               IMemoryCache cache = null;
               if (!(request.IdPedido.HasValue && request.IdPedido.Value > 0) && documentId == 0)
               {
                  var hashPayload = HashPayloadPedidoSdk(request);
                  cache = HttpContext.RequestServices.GetService(typeof(IMemoryCache)) as IMemoryCache;
                  cacheKey = $"pedido-sdk-payload:{HuellaConexion(_connectionString)}:{usuario}:{hashPayload}";
                  if (cache != null && cache.TryGetValue<string>(cacheKey, out var respuestaPrevia) && !string.IsNullOrEmpty(respuestaPrevia))
                     return Content(respuestaPrevia, "application/json", Encoding.UTF8);

                  // The payload lock sits on its own connection and is keyed by customer and hash.
                  // If it cannot be acquired, candadoPayload stays null and the finally block only
                  // disposes the connection. The cache is checked again once the lock is held, so
                  // an identical request that finished while this one waited returns its stored
                  // reply instead of posting a second time.
                  connCandadoPayload = new SqlConnection(_connectionString);
                  await connCandadoPayload.OpenAsync();
                  var recursoPayload = $"pedido-sdk-payload:{request.ClienteId}:{hashPayload}";
                  if (await AdquirirCandadoAsync(connCandadoPayload, recursoPayload) < 0)
                     return StatusCode(409, new { success = false, message = "Ya se está capturando un pedido idéntico. Intente de nuevo." });
                  candadoPayload = recursoPayload;

                  if (cache != null && cache.TryGetValue<string>(cacheKey, out var respuestaConcurrente) && !string.IsNullOrEmpty(respuestaConcurrente))
                     return Content(respuestaConcurrente, "application/json", Encoding.UTF8);
               }

               // When an existing order is being created, its document link is read once before
               // taking the capture lock and once after it. Finding a document either time returns
               // success with yaExistia, so repeated calls act as idempotent rather than failing.
               if (request.IdPedido.HasValue && request.IdPedido.Value > 0 && request.DocumentId.GetValueOrDefault() == 0)
               {
                  long docPrevio = (await ObtenerDocumentIdPedidoAsync(conn, request.IdPedido.Value)).GetValueOrDefault();
                  if (docPrevio > 0)
                     return Ok(new { success = true, documentId = docPrevio, yaExistia = true, message = $"El pedido ya fue capturado (documento {docPrevio})." });

                  var recursoCaptura = $"pedido-captura:{request.IdPedido.Value}";
                  if (candados.Anotar(recursoCaptura, await AdquirirCandadoAsync(conn, recursoCaptura)) < 0)
                     return StatusCode(409, new { success = false, message = "El pedido se está capturando en otra sesión." });

                  long docConcurrente = (await ObtenerDocumentIdPedidoAsync(conn, request.IdPedido.Value)).GetValueOrDefault();
                  if (docConcurrente > 0)
                     return Ok(new { success = true, documentId = docConcurrente, yaExistia = true, message = $"El pedido fue capturado por otra sesión (documento {docConcurrente})." });
               }

               // cantidadesPorProducto sums the quantities for each resolved product ID, and these
               // totals are later used to match orphan documents.
               var productos = new List<object>();
               var noEncontrados = new List<string>();
               var cantidadesPorProducto = new Dictionary<long, decimal>();
               foreach (var p in request.Productos)
               {
                  if (string.IsNullOrWhiteSpace(p.Codigo) && string.IsNullOrWhiteSpace(p.Descripcion))
                     continue;

                  var codigo = (p.Codigo ?? "").Trim();
                  var descripcion = (p.Descripcion ?? "").Trim();
                  long? productoId = null;
                  var clave = codigo;

                  if (!string.IsNullOrEmpty(codigo))
                  {
                     // Only plain digits parse with NumberStyles.None, so "0042" gives 42 and
                     // "12A" or "-5" gives 0. The numeric value is passed to the lookup alongside
                     // the text code.
                     long idNumerico = long.TryParse(codigo, NumberStyles.None, CultureInfo.InvariantCulture, out var parsed) ? parsed : 0L;
                     var coincidencias = (await BuscarProductoPorCodigoAsync(conn, codigo, idNumerico)).ToList();
                     // More than one distinct product ID for a code rejects the order and lists
                     // every candidate. A product is taken only when exactly one row comes back,
                     // and its catalog key then replaces the typed code.
                     if (coincidencias.Select(c => c.Item1).Distinct().Count() > 1)
                     {
                        return BadRequest(new
                        {
                           success = false,
                           message = $"La clave '{codigo}' coincide con varios productos: {string.Join("; ", coincidencias.Select(c => "ID " + c.Item1.ToString() + " - " + (c.Item2 ?? "").Trim()))}. Corrija el catálogo."
                        });
                     }
                     if (coincidencias.Count == 1)
                     {
                        productoId = coincidencias[0].Item1;
                        clave = (coincidencias[0].Item2 ?? "").Trim();
                     }
                  }

                  if (productoId.HasValue)
                  {
                     // Quantities are rounded with Math.Round before they are summed, which for
                     // decimal uses banker's rounding, so 2.5 gives 2 and 3.5 gives 4. Lines of
                     // 1.2 and 3 for the same product therefore add up to 4, while each line still
                     // sends its unrounded quantity to the bridge.
                     cantidadesPorProducto[productoId.Value] =
                        (cantidadesPorProducto.TryGetValue(productoId.Value, out var acumulado) ? acumulado : 0m) + Math.Round(p.Cantidad);
                     productos.Add(new
                     {
                        productoId = productoId.Value,
                        clave,
                        descripcion,
                        cantidad = p.Cantidad,
                        precio = p.PrecioUnitario,
                        descuento = p.Descuento,
                        comentario = p.Comentario
                     });
                  }
                  else
                  {
                     // Unresolved lines are left out of the payload, and their labels appear only
                     // when no line resolves at all.
                     noEncontrados.Add($"'{p.Codigo} / {p.Descripcion}'");
                  }
               }

               if (productos.Count == 0)
               {
                  var detalle = noEncontrados.Count > 0 ? "No encontrados: " + string.Join("; ", noEncontrados) : "";
                  return BadRequest(new { success = false, message = "Ningún producto del pedido existe en el catálogo. " + detalle });
               }

               // Attempt tracking is used only when creating a document for an existing order, and
               // only when IntentoListoAsync returns true.
               bool usarIntento = request.IdPedido.HasValue && request.IdPedido.Value > 0 && documentId == 0
                  && await IntentoListoAsync(conn);

               if (usarIntento)
               {
                  // The tuple's status, its Item2 and its optional module (Item3) drive the
                  // search. Orphan documents are looked up by customer, by the attempt's module or
                  // else the current one, by Item2 and by the summed quantities.
                  var intento = await LeerIntentoAsync(conn, request.IdPedido.Value);
                  if (intento.Item1 == "EN_CURSO" && intento.Item2.HasValue)
                  {
                     var huerfanos = await BuscarDocsHuerfanosAsync(conn, request.ClienteId, intento.Item3 ?? moduloId, intento.Item2.Value, cantidadesPorProducto, 0L);
                     // When exactly one orphan matches, it is linked and returned as recuperado,
                     // and a failed totals rollup is ignored because the link is already stored.
                     // Several matches return 409 and leave the attempt untouched. No match clears
                     // the attempt, after which a fresh attempt is registered before the bridge is
                     // called.
                     if (huerfanos.Count == 1)
                     {
                        await VincularDocumentoRecuperadoAsync(conn, request.IdPedido.Value, huerfanos[0]);
                        try
                        {
                           await RollupTotalesFacturaAsync(conn, huerfanos[0]);
                        }
                        catch
                        {
                        }
                        _logger.LogInformation("Pedido {IdPedido} recuperado con el documento {DocumentId} de un intento anterior", request.IdPedido.Value, huerfanos[0]);
                        return Ok(new { success = true, documentId = huerfanos[0], yaExistia = true, recuperado = true, message = $"Se recuperó el documento {huerfanos[0]} de un intento anterior." });
                     }
                     if (huerfanos.Count > 1)
                     {
                        return StatusCode(409, new
                        {
                           success = false,
                           requiereReconciliacion = true,
                           message = "Hay varios documentos posibles del intento anterior (" + string.Join(", ", huerfanos) + "); requiere reconciliación manual."
                        });
                     }
                     await LimpiarIntentoAsync(conn, request.IdPedido.Value);
                  }
                  await RegistrarIntentoAsync(conn, request.IdPedido.Value, moduloId);
               }

               // Missing strings become empty strings and a missing depot becomes 0. NombrePlanta
               // is sent as titulo, and documentId is 0 when a new document is being created.
               var payload = new
               {
                  documentId = request.DocumentId.GetValueOrDefault(),
                  clienteId = request.ClienteId,
                  moduleId = request.ModuleId.GetValueOrDefault(moduloId),
                  serie = request.Serie ?? "",
                  depotId = request.DepotId.GetValueOrDefault(),
                  titulo = request.NombrePlanta ?? "",
                  ordenCompra = request.OrdenCompra ?? "",
                  productos
               };

               // The timeout is 120 seconds, and it surfaces as TaskCanceledException, which the
               // catch maps to 504. The attempt then stays EN_CURSO, so a retry goes through
               // orphan recovery.
               using var http = _bridgeFactory.Create();
               http.Timeout = TimeSpan.FromSeconds(120);
               var url = "/capturar-sdk";
               var contenido = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
               using var resp = await http.PostAsync(url, contenido);
               var raw = await resp.Content.ReadAsStringAsync();

               // A 2xx reply can still carry success:false in its body. Only a literal false
               // counts as failure, while unparseable JSON or a missing success field is treated
               // as success.
               if (resp.IsSuccessStatusCode)
               {
                  bool exito = true;
                  try
                  {
                     var root = JsonSerializer.Deserialize<JsonElement>(raw);
                     if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("success", out var successProp) && successProp.ValueKind == JsonValueKind.False)
                        exito = false;
                  }
                  catch
                  {
                  }

                  // A body failure clears the attempt so that the next call starts fresh, and
                  // MensajeBridgeSeguro builds the message from raw with a fallback text.
                  if (!exito)
                  {
                     if (usarIntento)
                        await LimpiarIntentoAsync(conn, request.IdPedido.Value);
                     return BadRequest(new { success = false, message = MensajeBridgeSeguro(raw, "No se pudo capturar el pedido.", "capturar-sdk") });
                  }
               }

               // A non-2xx status is passed through to the caller, and in this case the attempt is
               // not cleared.
               if (!resp.IsSuccessStatusCode)
                  return StatusCode((int)resp.StatusCode, new { success = false, message = MensajeBridgeSeguro(raw, "No se pudo capturar el pedido.", "capturar-sdk") });

               // Linking and totals run only when there is an order, while captures without an
               // order go straight to caching.
               if (request.IdPedido.HasValue && request.IdPedido.Value > 0)
               {
                  // A missing, non-integer or unparseable documentId leaves docBridge at 0.
                  long docBridge = 0L;
                  try
                  {
                     var root = JsonSerializer.Deserialize<JsonElement>(raw);
                     if (root.TryGetProperty("documentId", out var docProp) && docProp.TryGetInt64(out var docValor))
                        docBridge = docValor;
                  }
                  catch
                  {
                  }

                  if (documentId == 0)
                  {
                     // In create mode a reply without an id returns 502 with
                     // requiereReconciliacion, because the document may exist even though its
                     // identifier never arrived.
                     if (docBridge <= 0)
                     {
                        _logger.LogError("El bridge no devolvió documentId para el pedido {IdPedido}: {Respuesta}",
                           request.IdPedido.Value, raw.Length > 500 ? raw.Substring(0, 500) : raw);
                        return StatusCode(502, new { success = false, requiereReconciliacion = true, message = "El documento pudo crearse pero no se recibió su identificador; requiere reconciliación." });
                     }

                     // Linking is tried up to three times, 500 ms apart, with no wait after the
                     // last try, so the extra delay is at most 1 second.
                     bool guardado = false;
                     Exception ultimoError = null;
                     for (int reintento = 0; reintento < 3 && !guardado; reintento++)
                     {
                        try
                        {
                           await MarcarPedidoCapturadoAsync(conn, request.IdPedido.Value, docBridge, usarIntento);
                           guardado = true;
                        }
                        catch (Exception ex)
                        {
                           ultimoError = ex;
                           if (reintento < 2)
                              await Task.Delay(500);
                        }
                     }

                     // If all three tries fail, the reply is a 500 that still carries docBridge so
                     // the caller can reconcile the order by hand.
                     if (!guardado)
                     {
                        _logger.LogError(ultimoError, "No se pudo ligar el pedido {IdPedido} con el documento {DocumentId}", request.IdPedido.Value, docBridge);
                        return StatusCode(500, new
                        {
                           success = false,
                           requiereReconciliacion = true,
                           documentId = docBridge,
                           message = $"El documento {docBridge} se creó pero no se pudo ligar al pedido {request.IdPedido.Value}; requiere reconciliación."
                        });
                     }

                     // Recalculating totals is best-effort: a failure is logged as a warning and
                     // the capture still succeeds.
                     try
                     {
                        await RollupTotalesFacturaAsync(conn, docBridge);
                     }
                     catch (Exception ex)
                     {
                        _logger.LogWarning(ex, "No se pudieron recalcular los totales del documento {DocumentId}", docBridge);
                     }
                  }
                  else if (docBridge > 0)
                  {
                     try
                     {
                        await RollupTotalesFacturaAsync(conn, docBridge);
                     }
                     catch (Exception ex)
                     {
                        _logger.LogWarning(ex, "No se pudieron recalcular los totales del documento {DocumentId}", docBridge);
                     }
                  }

                  // The purchase order is saved separately, and a failure here is only logged.
                  try
                  {
                     if (!string.IsNullOrWhiteSpace(request.OrdenCompra))
                        await GuardarOrdenCompraAsync(conn, request.IdPedido.Value, request.OrdenCompra);
                  }
                  catch (Exception ex)
                  {
                     _logger.LogWarning(ex, "No se pudo guardar la orden de compra del pedido {IdPedido}", request.IdPedido.Value);
                  }
               }

               // Only captures that have a cacheKey, that is captures without an order, are
               // cached, and each entry lasts 300 seconds.
               if (cache != null && cacheKey != null)
                  cache.Set(cacheKey, raw, TimeSpan.FromSeconds(300));

               // raw is parsed and written back as JSON, and if raw is not valid JSON the parse
               // throws and the catch returns 500.
               return Ok(JsonSerializer.Deserialize<dynamic>(raw));
            }
            catch (Exception ex)
            {
               _logger.LogError(ex, "Error al capturar el pedido vía SDK");
               // Timeouts and transport errors mean the bridge may or may not have created the
               // document, so they are flagged with resultadoIncierto, and every other error
               // returns 500.
               if (ex is TaskCanceledException || ex is TimeoutException || ex is HttpRequestException)
                  return StatusCode(504, new { success = false, resultadoIncierto = true, message = "El bridge no respondió a tiempo; verifique si el documento se creó antes de reintentar." });
               return StatusCode(500, new { success = false, message = "Error interno al capturar el pedido." });
            }
         }
         finally
         {
            // The lock is released on the same connection that acquired it. A failed release is
            // logged rather than thrown, and the connection is always disposed.
            if (connCandadoPayload != null)
            {
               if (candadoPayload != null)
               {
                  try
                  {
                     await LiberarCandadoAsync(connCandadoPayload, candadoPayload);
                  }
                  catch (Exception ex)
                  {
                     _logger.LogWarning(ex, "No se pudo liberar el candado del pedido");
                  }
               }
               connCandadoPayload.Dispose();
            }
         }
      }
   }
}
