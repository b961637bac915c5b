/*
 * Accepts a customer order posted as JSON, rejects bad, oversized or disallowed requests, and
 * rewrites the order lines into a canonical {"partidas": [...]} object, setting authorised prices
 * when the caller is an external customer. A SHA-256 signature of the customer, plant, notes and
 * normalised lines names the order message and keys a 120-second memory cache, so a repeat
 * submission returns the earlier order ID instead of creating a new one. Message creation, the
 * existing-order lookup, order creation and message association all run on one connection inside
 * one transaction, which is committed only when a new order is made. Two helpers load invoice
 * document details and queue notifications, and the notification helper swallows failures.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

public partial class PedidosController : ControllerBase
{

    [HttpPost]
    public async Task<IActionResult> PostNuevoPedido([FromBody] SolicitudPedidoCliente request)
    {
        // Any unexpected exception below is logged and becomes a 500, and an uncommitted
        // transaction is rolled back when its using scope disposes it.
        try
        {
            if (request == null || string.IsNullOrWhiteSpace(request.DetalleJSON))
                return BadRequest(new { success = false, message = "Solicitud invalida." });

            // A BusinessEntityID rejected by ClientePermitido yields 403 before the payload is
            // even measured or parsed.
            if (!ClientePermitido(request.BusinessEntityID))
                return Forbid();

            // Cap tamaño del JSON antes de parsear (previene OOM con payloads enormes).
            if (request.DetalleJSON!.Length > MaxPedidoJsonLength)
                return BadRequest(new { success = false, message = $"El pedido excede el tamano maximo de {MaxPedidoJsonLength} caracteres." });

            // Sucursales en venta a congelado: no se aceptan pedidos de cliente.
            if (await _inventoryService.IsAlmacenCongeladoAsync(GetSucursalIdFromClaim()))
                return BadRequest(new { success = false, message = "La sucursal opera en venta a congelado: no se aceptan pedidos de cliente." });

            // Normalizar el JSON de partidas con canonizacion comun y precios autorizados para clientes externos.
            string? presentacionPedido = null;
            JsonArray canonica;
            try
            {
                var root = JsonNode.Parse(request.DetalleJSON!);
                // Either a bare array of lines or an object whose "partidas" property is an array
                // is accepted; anything else, including a non-array "partidas", is rejected.
                var partidasArray = (root as JsonArray)
                    ?? ((root as JsonObject)?["partidas"] as JsonArray);
                if (partidasArray is null)
                    return BadRequest(new { success = false, message = "Formato de pedido invalido." });

                // presentacionPedido (txtComentariosArmado): pertenece al encabezado, no se
                // persiste dentro del JSON.
                if (root is JsonObject rootObj && rootObj.TryGetPropertyValue("presentacionPedido", out var pp) && pp is not null)
                {
                    // The presentation text is kept aside, trimmed, and re-attached to the wrapper
                    // object at the end, so it never sits inside the lines array.
                    presentacionPedido = StrNodoPartida(pp).Trim();
                    if (presentacionPedido.Length > MaxComentariosLength)
                        return BadRequest(new { success = false, message = "Los comentarios de armado del pedido son demasiado largos." });
                }

                // CanonizarPartidas returns the normalised array through canonica or returns an
                // error message; only JSON parse failures reach the JsonException handler below.
                var err = CanonizarPartidas(partidasArray, out canonica);
                if (err is not null)
                    return BadRequest(new { success = false, message = err });
            }
            catch (JsonException)
            {
                return BadRequest(new { success = false, message = "El detalle del pedido tiene un formato invalido." });
            }

            if (EsClienteExterno())
            {
                // Precio autorizado del cliente para cada partida del pedido.
                using var conPre = new SqlConnection(_connectionString);
                foreach (var item in canonica)
                {
                    // Non-object entries are skipped here, so they receive no authorised price.
                    if (item is not JsonObject partida) continue;

                    var ref_ = StrNodoPartida(partida["Referencia"]).Trim();
                    if (string.IsNullOrEmpty(ref_))
                        return BadRequest(new { success = false, message = "El pedido contiene una referencia vacia." });

                    var productId = await TraducirReferenciaAProductIdAsync(conPre, ref_);
                    if (productId is null)
                        return BadRequest(new { success = false, message = $"La referencia '{ref_}' no existe o no esta habilitada para clientes externos." });

                    dynamic? precioActual = await _pedidosService.GetPrecioEspecificoAsync(productId.Value, request.BusinessEntityID);
                    if (precioActual == null)
                        return BadRequest(new { success = false, message = $"La referencia '{ref_}' no esta vigente en el catalogo." });

                    decimal precioNegociado2 = 0m;
                    // A missing or unparsable negotiated price is treated as 0 before correction.
                    if (partida["PrecioNegociado"] is not null && !TryDecimalNodo(partida["PrecioNegociado"]!, out precioNegociado2))
                        precioNegociado2 = 0m;

                    // The corrected price replaces whatever price the browser sent, and erno is
                    // stored beside it; a non-positive result rejects the whole order rather than
                    // just the line.
                    var (corr2, erno) = ((IDictionary<string, object?>)precioActual).CorrectorPrecioMaquila(precioNegociado2);
                    if (corr2 <= 0m)
                        return BadRequest(new { success = false, message = $"La referencia '{ref_}' no permite precio de maquila: sin piezas por kilo o precio normal no positivo." });
                    partida["Precio"] = corr2;
                    partida["Erno"] = erno;

                    // Campos operativos que dependen de precarado y nunca deben venir del navegador.
                    partida.Remove("SucursalID");
                    partida.Remove("AlmacenDefaultID");
                    partida.Remove("DocInsumo");
                }
            }

            var partidasNodo = new JsonObject { ["partidas"] = canonica };
            if (presentacionPedido is not null)
                partidasNodo["presentacionPedido"] = presentacionPedido;
            // Because DetalleJSON is overwritten, the signature, the dedup key and the stored
            // order all use the normalised text rather than the raw request body.
            request.DetalleJSON = partidasNodo.ToJsonString();

            using var conn = new SqlConnection(_connectionString);
            await conn.OpenAsync();

            var nombreTomado = User.Identity?.Name;
            var probe = await ObtenerVendedorAsignadoAsync(conn, request.BusinessEntityID);
            // A seller lookup that returns 0 rejects the customer before any transaction starts.
            if (probe == 0) return BadRequest(new { success = false, message = "Cliente sin vendedor asignado." });

            // Nombre de mensaje determinístico a partir de una firma SHA-256 del pedido,
            // para reconocer reintentos y envíos duplicados.
            var detalleHash = Convert.ToHexString(
                System.Security.Cryptography.SHA256.HashData(
                    System.Text.Encoding.UTF8.GetBytes(JsonSerializer.Serialize(new { b = request.BusinessEntityID, p = request.Planta ?? "", n = request.NotasCliente ?? "", d = request.DetalleJSON }))));
            // For user "ana", "pedido-ana-" is 11 characters followed by 64 hex characters, 75 in
            // total; because the shortest possible name is 72, the message name below is always
            // cut to 60 characters, while the cache key keeps the full string.
            var nombrePedido = $"pedido-{nombreTomado ?? "cliente"}-{detalleHash}";

            // Dedup in-memory dentro de la ventana de 120s.
            var memCacheP = HttpContext.RequestServices.GetService(typeof(IMemoryCache)) as IMemoryCache;
            // This first dedup check runs before a transaction is opened: a cached positive ID for
            // the same signature returns that order with yaExistia set to true.
            if (memCacheP != null && memCacheP.TryGetValue<int>(nombrePedido, out var emitidoPedidoId) && emitidoPedidoId > 0)
                return Ok(new { success = true, idPedido = emitidoPedidoId, yaExistia = true, message = $"Pedido creado correctamente (ID #{emitidoPedidoId})." });

            using var tx = conn.BeginTransaction();

            // Registro del mensaje del pedido.
            var msgIdPedido = await CrearMensajePedidoAsync(
                conn, tx, nombrePedido.Length > 60 ? nombrePedido.Substring(0, 60) : nombrePedido);

            // A negative message ID ends the request with 503 after rolling back, so nothing is
            // written.
            if (msgIdPedido < 0)
            {
                tx.Rollback();
                return StatusCode(503, new { success = false, message = "Base de datos en modo de evento." });
            }

            // Race lookup: otro hilo pudo insertar el mismo nombre entre el probe y el INSERT.
            if (memCacheP != null && memCacheP.TryGetValue<int>(nombrePedido, out var emitidoPedidoId2) && emitidoPedidoId2 > 0)
            {
                // The rollback discards the message row that was just inserted for this duplicate.
                tx.Rollback();
                return Ok(new { success = true, idPedido = emitidoPedidoId2, yaExistia = true, message = $"Pedido creado correctamente (ID #{emitidoPedidoId2})." });
            }

            var idPedido = await ProcesarPedidoClienteAsync(
                conn, tx, nombreTomado ?? "", request.BusinessEntityID,
                request.Planta ?? "", request.NotasCliente ?? "", request.DetalleJSON ?? "");

            // A positive ID here means an order for this request already exists; the rollback
            // discards the new message row, and caching the ID makes retries within 120 seconds
            // stop at the first check.
            if (idPedido is not null && idPedido > 0)
            {
                tx.Rollback();

                memCacheP?.Set(nombrePedido, idPedido.Value, TimeSpan.FromSeconds(120));
                return Ok(new { success = true, idPedido = idPedido.Value, yaExistia = true, message = $"Pedido creado correctamente (ID #{idPedido.Value})." });
            }

            // Only this path creates an order: the ID is generated, the message is linked to it,
            // and the commit makes both visible together.
            var idBackend = await GenerarIdPedidoClienteAsync(conn, tx, request.BusinessEntityID, request.Planta, request.NotasCliente, request.DetalleJSON, nombreTomado ?? "");
            await AsociarMensajeClienteAsync(conn, idBackend, tx);

            tx.Commit();

            // The ID is cached only after the commit, so a resubmission within 120 seconds returns
            // an order that is already stored.
            memCacheP?.Set(nombrePedido, idBackend, TimeSpan.FromSeconds(120));

            return Ok(new { success = true, idPedido = idBackend, message = $"Pedido creado correctamente (ID #{idBackend})." });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error general en pedidos");
            return StatusCode(500, new { success = false, message = "Error interno del servidor." });
        }
    }

    /// <summary>Datos del DocumentoRecibos y folio/serie de la factura SAT del pedido (panel Lorlerel de Pedidos).</summary>
    private static async Task<PedidoDocBriteVexnfo?> LoadDocBriteVexnfoAsync(SqlConnection db, long documentId)
    {
        // Zero or negative IDs return null without querying the database.
        if (documentId <= 0) return null;

        return await ObtenerInfoDocLorlerelAsync(db, documentId);
    }


    private async Task NotificarPedidoClienteAsync(SqlConnection db, int idPedido, long pedidoClienteId)
    {
        // Queueing failures are logged as warnings and never rethrown, so a notification error
        // cannot fail the caller's operation.
        try
        {
            await EncolarNotificacionPedidoClienteAsync(db, idPedido, pedidoClienteId);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "No se pudo encolar notificación de pedido cliente idPedido={IdPedido}", idPedido);
        }
    }

}
