/*
 * Lets a caller replace the line items of an existing order and merge them into the order's stored
 * JSON detail. It first checks caller type, request shape and access, then takes a per-order
 * session lock and re-reads the order. It rejects the edit if the order is paid, in production,
 * applied or flagged as blocked. Otherwise it canonicalises the new items, merges notes and
 * delivery fields over the stored detail, saves it and recalculates the order.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

public partial class PedidosController : ControllerBase
{
    /// <summary>Actualiza el detalle de partidas de un pedido.</summary>
    [HttpPut("{id:int}/detalle")]
    public async Task<IActionResult> ActualizarDetallePedido(int id, [FromBody] ActualizarDetallePedidoRequest? request)
    {
        // External clients are refused before any input is read or any connection is opened.
        if (EsClienteExterno()) return Forbid();
        if (request == null || request.IdPedido <= 0 || string.IsNullOrWhiteSpace(request.DetalleJSON))
            return BadRequest(new { success = false, message = "Datos incompletos." });
        // The limit counts characters of the raw JSON text, checked before anything is parsed.
        if (request.DetalleJSON.Length > MaxPedidoJsonLength)
            return BadRequest(new { success = false, message = "Detalle demasiado grande." });
        try
        {
            using var conn = new SqlConnection(_connectionString);
            await conn.OpenAsync();
            // Disposed asynchronously when the method exits, so any lock it records stays held
            // through the save and the recalculation.
            await using var candados = new CandadosSesion(conn, _logger);
            // Access is checked before locking, so a caller without rights to the order's
            // subempresa never takes the lock.
            dynamic? pedido = await CotizacionesWebHelper.ObtenerPedidoAcceso(conn, request.IdPedido);
            if (pedido == null)
                return NotFound(new { success = false, message = "El pedido no existe." });
            if (!PuedeAccederSubempresa(Convert.ToInt64(pedido.idsubempresa)))
                return Forbid();
            // Candado exclusivo de la partida del pedido durante la edición
            var clavePartida = $"pedido_detalle_{request.IdPedido}";
            // A negative result from Anotar is treated as the lock being held by another session
            // and returns 409.
            if (candados.Anotar(clavePartida, await CandadosSesion.AdquirirAsync(conn, clavePartida)) < 0)
                return StatusCode(409,
                    new { success = false, message = "El pedido se está editando en otra sesión. Intenta de nuevo en unos momentos." });
            // Se vuelve a leer el pedido ya dentro del candado
            dynamic? pedidoEdicion = await CotizacionesWebHelper.ObtenerPedidoEdicion(conn, request.IdPedido);
            if (pedidoEdicion == null)
                return NotFound(new { success = false, message = "El pedido no existe." });
            // A null id becomes 0, so an order with no payment, production or branch passes the
            // checks below.
            long idPago = pedidoEdicion.idpago == null ? 0L : Convert.ToInt64(pedidoEdicion.idpago);
            long idProduccion = pedidoEdicion.idproduccion == null ? 0L : Convert.ToInt64(pedidoEdicion.idproduccion);
            long idSucursal = pedidoEdicion.idsucursal == null ? 0L : Convert.ToInt64(pedidoEdicion.idsucursal);
            if (idPago > 0)
                return StatusCode(409,
                    new { success = false, message = "El pedido ya tiene un abono registrado y no puede modificarse." });
            if (idProduccion > 0)
                return StatusCode(409,
                    new { success = false, message = "El pedido ya tiene piezas en proceso y no puede modificarse." });
            // The status is canonicalised first, then compared ordinally with "APLICADO".
            if (string.Equals(CanonEstatusPedido((string)pedidoEdicion.estatus), "APLICADO", StringComparison.Ordinal))
                return StatusCode(409,
                    new { success = false, message = "El pedido no está disponible para edición: verifica su estado." });
            var detalleActual = new JsonObject();
            try
            {
                // A null stored detail parses as "{}". Stored JSON that is not an object also
                // leaves an empty object. Keys already in the stored detail survive the merge
                // unless overwritten below.
                if (JsonNode.Parse((string)pedidoEdicion.pedido2 ?? "{}") is JsonObject existente)
                    detalleActual = existente;
            }
            catch (JsonException)
            {
                // Un detalle guardado ilegible se reemplaza por uno nuevo
            }
            // Only a JSON boolean true blocks editing. A missing flag, false or a non-boolean
            // value does not.
            if (detalleActual.TryGetPropertyValue("bloqueado", out var nodoBloqueo)
                && nodoBloqueo is JsonValue valorBloqueo
                && valorBloqueo.TryGetValue<bool>(out var bloqueado) && bloqueado)
                return StatusCode(409,
                    new { success = false, message = "El pedido está bloqueado y no puede editarse." });
            JsonNode? detalleNode;
            try
            {
                detalleNode = JsonNode.Parse(request.DetalleJSON);
            }
            catch (JsonException)
            {
                return BadRequest(new { success = false, message = "El detalle no tiene un formato válido." });
            }
            var detalleObjeto = detalleNode as JsonObject;
            // Accepts either a bare array of items or an object with a "partidas" array. With a
            // bare array, detalleObjeto is null, so notes and delivery fields are left unchanged.
            var partidas = detalleNode as JsonArray ?? detalleObjeto?["partidas"] as JsonArray;
            if (partidas == null)
                return BadRequest(new { success = false, message = "El detalle no es válido." });
            // A non-null result is an error message sent back as-is. On success, canonNode
            // replaces the stored items wholesale.
            var canon = CanonizarPartidas(partidas, out var canonNode);
            if (canon != null)
                return BadRequest(new { success = false, message = canon });
            detalleActual["partidas"] = canonNode;
            if (detalleObjeto != null)
            {
                // A missing or null "observaciones" keeps the stored notes.
                if (detalleObjeto.TryGetPropertyValue("observaciones", out var nodoObservaciones) && nodoObservaciones != null)
                {
                    var observaciones = StrNodoPartida(nodoObservaciones).Trim();
                    // The 500-character limit applies after trimming.
                    if (observaciones.Length > MaxComentariosLength)
                        return BadRequest(new { success = false, message = "Las observaciones son demasiado largas." });
                    detalleActual["observaciones"] = observaciones;
                }
                // Values that are invalid or out of range are ignored silently and the stored
                // value stays. A fractional value is truncated by the cast, e.g. 7.9 becomes 7.
                if (detalleObjeto.TryGetPropertyValue("diasEntrega", out var nodoDias)
                    && TryDecimalNodo(nodoDias, out var diasEntrega)
                    && diasEntrega > 0m && diasEntrega <= int.MaxValue)
                    detalleActual["diasEntrega"] = (int)diasEntrega;
                // Zero is accepted here, unlike diasEntrega.
                if (detalleObjeto.TryGetPropertyValue("idDireccionEntrega", out var nodoDireccion)
                    && TryDecimalNodo(nodoDireccion, out var idDireccion)
                    && idDireccion >= 0m && idDireccion <= long.MaxValue)
                    detalleActual["idDireccionEntrega"] = (long)idDireccion;
                // La sucursal del pedido prevalece sobre la que envíe el cliente
                if (idSucursal > 0)
                {
                    // Writes the order's branch only when the client sends a different one. For
                    // example, if the order has branch 4 and the client sends 9, 4 is stored. An
                    // absent or matching value leaves the stored key untouched.
                    if (detalleObjeto.TryGetPropertyValue("idsucursal", out var nodoSucursal)
                        && TryDecimalNodo(nodoSucursal, out var sucursalCliente)
                        && sucursalCliente != idSucursal)
                        detalleActual["idsucursal"] = idSucursal;
                    if (detalleObjeto.TryGetPropertyValue("idsucursalEntrega", out var nodoSucursalEntrega)
                        && TryDecimalNodo(nodoSucursalEntrega, out var sucursalEntrega)
                        && sucursalEntrega != idSucursal)
                        detalleActual["idsucursalEntrega"] = idSucursal;
                }
            }
            var detalleCompleto = detalleActual.ToJsonString();
            // Rechecked on the merged document, because keys kept from the stored detail can push
            // it past the limit even when the request was small.
            if (detalleCompleto.Length > MaxPedidoJsonLength)
                return BadRequest(new { success = false, message = "Detalle demasiado grande." });
            // Saving and recalculation use the same connection and run while the lock is still
            // held.
            await CotizacionesWebHelper.GuardarDetallePedido(conn, request.IdPedido, detalleCompleto);
            await CotizacionesWebHelper.RecalcularPedido(conn, request.IdPedido, null);
            return Ok(new { success = true });
        }
        catch (Exception ex)
        {
            // request is non-null here because a null request is rejected before the try block.
            _logger.LogError(ex, "ActualizarDetallePedido pedido={Pedido}", request.IdPedido);
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { success = false, message = "Ocurrió un error al actualizar el pedido." });
        }
    }
}
