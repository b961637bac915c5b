/*
 * Exposes two sales-order endpoints. Generating a delivery runs as one path on a single SQL
 * connection: it refuses external clients, checks the order's client against the caller, and works
 * out which accounting document to deliver against. That document is either the one stored on the
 * order or an override, which must pass ownership checks and is then recorded on the order. It
 * then takes a per-order lock, refuses cancelled orders and posts the items to the bridge service.
 * The bridge reply is checked for an HTTP failure, a business-level ok=false and a missing plan id
 * before the delivery is written back to the order with retries, and the lock and connection
 * opened at the start are released only in the finally block. The catalog endpoint passes the
 * external-client flag to the order service and returns its result.
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
        /// <summary>
        /// 4) Generar pedido de entrega parcial cliente.
        ///    body { idPedido, items:[{documentItemId, cantidad}] }.
        /// </summary>
        [HttpPost("generar-entrega")]
        public async Task<IActionResult> GenerarEntrega([FromBody] GenerarEntregaRequest request)
        {
            // External clients are refused outright, before any database connection is opened.
            if (EsClienteExterno())
            {
                return Forbid();
            }
            // A missing body or a non-positive id returns 400 without touching the database.
            if (request == null || request.IdPedido <= 0)
            {
                return BadRequest(new { success = false, message = "idPedido obligatorio." });
            }

            // Declared outside the try so the finally block can dispose whatever was created, even
            // when an early return or an exception leaves one of them null.
            SqlConnection loc_conexion = null;
            CandadosSesion loc_candados = null;
            try
            {
                loc_conexion = new SqlConnection(_connectionString);
                await loc_conexion.OpenAsync();
                // The lock holder is built on this same connection, so the connection has to stay
                // open for as long as the holder is in use.
                loc_candados = new CandadosSesion(loc_conexion, _logger);

                // Tenant del pedido y validacion de portal ANTES de mutar.
                long? loc_cliente = await PedidosData.LeerClientePedidoAsync(loc_conexion, request.IdPedido);
                // The client check runs only when the order has a client; with no client found and
                // no override, the flow goes on to the stored-document check.
                if (loc_cliente.HasValue && !ClientePermitido(loc_cliente.Value))
                {
                    return Forbid();
                }

                // Cuando se pasa DocumentIdPedidoOverride se valida que el documento
                // sea de pedido, del mismo tenant y que no pertenezca a otro pedido.
                long? loc_documentId = await PedidosData.ObtenerDocumentIdPedidoEntregaAsync(
                    loc_conexion, request.IdPedido);
                // An override counts only when it is positive; zero or a negative value falls
                // through to the stored document id.
                if (request.DocumentIdPedidoOverride.HasValue && request.DocumentIdPedidoOverride.Value > 0)
                {
                    // An override needs the order's client to compare against, so an order with no
                    // client is answered as not found.
                    if (!loc_cliente.HasValue)
                    {
                        return NotFound(new { success = false, message = "Pedido no encontrado." });
                    }

                    long loc_docOverride = request.DocumentIdPedidoOverride.Value;
                    PedidoDocBriteVexnfo loc_docLorlerel =
                        await LeerDocLorlerelAsync(loc_conexion, loc_docOverride);
                    if (loc_docLorlerel == null)
                    {
                        return BadRequest(new { success = false, message = "Documento " + loc_docOverride + " no existe en DocLorlerel" });
                    }
                    if (loc_docLorlerel.ModuleID != PedidosData.ModuleIdPedido)
                    {
                        return BadRequest(new { success = false, message = "Documento " + loc_docOverride + " no es de pedido" });
                    }
                    // A document from another client is a conflict (409) rather than a bad
                    // request.
                    if (loc_docLorlerel.BusinessEntityID != loc_cliente.Value)
                    {
                        return StatusCode(409, new { success = false, message = "Documento " + loc_docOverride + " no pertenece al tenant del pedido" });
                    }
                    // Any positive count means another order already references this document, so
                    // a count of 1 is rejected with 409.
                    if (await PedidosData.DocumentoPerteneceAOtroPedidoAsync(
                        loc_conexion, request.IdPedido, loc_docOverride) > 0)
                    {
                        return StatusCode(409, new { success = false, message = "Documento " + loc_docOverride + " no pertenece al pedido en curso" });
                    }
                    // The override replaces the stored id and is recorded on the order before the
                    // lock is taken, so it stays recorded even if a later step returns early.
                    loc_documentId = loc_docOverride;
                    await PedidosData.AnotarDocumentoAsync(
                        loc_conexion, request.IdPedido, loc_documentId.Value);
                }
                else if (!loc_documentId.HasValue || loc_documentId.Value <= 0)
                {
                    // notLinked lets the caller tell this case apart from the other 400 responses.
                    return BadRequest(new { success = false, notLinked = true, message = "El pedido no tiene documento BriteVex; reconectar el pedido" });
                }

                // The lock name is per order, so order 57 gives "csd_entrega_57" and deliveries on
                // different orders do not block each other.
                string loc_candado = "csd_entrega_" + request.IdPedido;
                // The acquisition result is registered with the holder that is disposed in the
                // finally block. A negative value means the lock was not obtained and is answered
                // with 409.
                int loc_ingreso = loc_candados.Anotar(loc_candado, await CandadosSesion.AdquirirAsync(loc_conexion, loc_candado));
                if (loc_ingreso < 0)
                {
                    return StatusCode(409, new { success = false, message = "Ya hay una entrega en curso para este pedido." });
                }

                // The status is read only after the lock is held, and CanonEstatusPedido
                // normalises it before the ordinal comparison with CANCELADO.
                string loc_estatusPedido = await PedidosData.LeerEstatusPedidoCortoAsync(loc_conexion, request.IdPedido);
                if (string.Equals(CanonEstatusPedido(loc_estatusPedido), "CANCELADO", StringComparison.Ordinal))
                {
                    return StatusCode(409, new { success = false, message = "Pedido cancelado; no se genera entrega" });
                }

                BridgeHttpClientFactory loc_bridgeFactory = _bridgeFactory;
                using HttpClient loc_cliente_bridge = loc_bridgeFactory.Create();
                // 900 seconds gives the bridge up to fifteen minutes. Past that the request throws
                // and ends in the general catch as a 500.
                loc_cliente_bridge.Timeout = TimeSpan.FromSeconds(900);
                long loc_documentIdPedido = loc_documentId.Value;
                // A null Items list is serialised as items:null, and each item is reduced to
                // documentItemId and cantidad.
                var loc_body = new
                {
                    documentIdPedido = loc_documentIdPedido,
                    items = request.Items?.Select(i => new { documentItemId = i.DocumentItemId, cantidad = i.Cantidad })
                };
                string loc_json = JsonSerializer.Serialize(loc_body);
                StringContent loc_content = new StringContent(loc_json, Encoding.UTF8, "application/json");
                using HttpResponseMessage loc_respuesta = await loc_cliente_bridge.PostAsync("/csag/generar-entrega", loc_content);
                string loc_cuerpo = await loc_respuesta.Content.ReadAsStringAsync();

                // A non-success status is passed through unchanged, so a 404 from the bridge
                // becomes a 404 here. The raw body is only logged, and the caller gets the text
                // built by MensajeBridgeSeguro.
                if (!loc_respuesta.IsSuccessStatusCode)
                {
                    _logger.LogError("Pedidos {Pedido}: bridge generar entrega fallo ({Status}): {Cuerpo}", request.IdPedido, loc_respuesta.StatusCode, loc_cuerpo);
                    string loc_mensajeOriginal = MensajeBridgeSeguro(loc_cuerpo, "Error al generar entrega en LORLEREL.", "Error del servicio Bridge.");
                    return StatusCode((int)loc_respuesta.StatusCode, new { success = false, message = loc_mensajeOriginal });
                }

                //  El bridge responde 200 en casos de negocio con ok=false; se detecta
                //  el campo ok del cuerpo y se devuelve el error sanitizado.
                try
                {
                    JsonElement loc_resultado = JsonSerializer.Deserialize<JsonElement>(loc_cuerpo);
                    if (loc_resultado.TryGetProperty("ok", out JsonElement loc_okProp)
                        && loc_okProp.ValueKind == JsonValueKind.False)
                    {
                        string loc_errorCrudo = loc_resultado.TryGetProperty("error", out JsonElement loc_errProp)
                            ? (loc_errProp.GetString() ?? "") : "";
                        if (string.IsNullOrEmpty(loc_errorCrudo) && loc_resultado.TryGetProperty("message", out JsonElement loc_msgProp))
                        {
                            loc_errorCrudo = loc_msgProp.GetString() ?? "";
                        }
                        _logger.LogError("Pedidos {Pedido}: bridge respondio ok=false: {Error}", request.IdPedido, loc_errorCrudo);
                        // The bridge's text, taken from error or else from message, is returned
                        // only when EsMensajeNegocioSeguro accepts it; otherwise a fixed text is
                        // sent.
                        return StatusCode(409, new { success = false, message = EsMensajeNegocioSeguro(loc_errorCrudo) ? loc_errorCrudo.Trim() : "No se pudo generar la entrega." });
                    }
                }
                catch
                {
                    //  Cuerpo no parseable como JSON: se continua con la lectura del resultado.
                }

                // Each default stays in place when its field is missing or of the wrong kind, and
                // a zero plan id is what triggers the 502 below.
                long loc_csaPlanId = 0L;
                string loc_planDocumentId = "";
                bool loc_planMCreado = false;
                double loc_backlogRestante = 0d;
                try
                {
                    // The body is parsed again here. If it is not JSON, the exception is only
                    // logged and the plan id stays 0.
                    JsonElement loc_resultadoPlan = JsonSerializer.Deserialize<JsonElement>(loc_cuerpo);
                    if (loc_resultadoPlan.TryGetProperty("csaPlanId", out JsonElement loc_planProp)
                        && loc_planProp.TryGetInt64(out long loc_planIdLeido))
                    {
                        loc_csaPlanId = loc_planIdLeido;
                    }
                    if (loc_resultadoPlan.TryGetProperty("planDocumentId", out JsonElement loc_planDocProp))
                    {
                        // A string is taken as it is; any other kind keeps its raw JSON text, so
                        // the number 1234 becomes "1234".
                        loc_planDocumentId = loc_planDocProp.ValueKind == JsonValueKind.String
                            ? (loc_planDocProp.GetString() ?? "") : loc_planDocProp.ToString();
                    }
                    if (loc_resultadoPlan.TryGetProperty("planMCreado", out JsonElement loc_mProp))
                    {
                        // Only a JSON true counts; false, null or the string "true" leave the
                        // delivery marked PARCIAL.
                        loc_planMCreado = loc_mProp.ValueKind == JsonValueKind.True;
                    }
                    if (loc_resultadoPlan.TryGetProperty("backlogRestante", out JsonElement loc_blProp)
                        && loc_blProp.ValueKind == JsonValueKind.Number)
                    {
                        loc_backlogRestante = loc_blProp.GetDouble();
                    }
                }
                catch (Exception excepcionPlan)
                {
                    _logger.LogWarning(excepcionPlan, "Pedidos {Pedido}: no se pudo leer el resultado del plan M-de-N", request.IdPedido);
                }

                // Getting past this check also means the body parsed as JSON, which the final
                // Deserialize for raw relies on.
                if (loc_csaPlanId <= 0L)
                {
                    _logger.LogError("Pedidos {Pedido}: el bridge no devolvio el documento de la entrega: {Cuerpo}", request.IdPedido, loc_cuerpo);
                    return StatusCode(502, new { success = false, message = "El servicio Bridge no devolvio el documento de la entrega." });
                }

                // La entrega ya existe en BriteVex: su registro en el pedido se reintenta
                // hasta tres veces antes de pedir reconciliacion.
                string loc_estatusEntrega = loc_planMCreado ? "COMPLETO" : "PARCIAL";
                bool loc_registrado = false;
                Exception loc_ultimaExcepcion = null;
                // There are three attempts, with a 500 ms pause after the first and second
                // failures only, so at most one second of waiting. The loop stops as soon as one
                // write succeeds.
                for (int loc_intento = 0; loc_intento < 3 && !loc_registrado; loc_intento++)
                {
                    try
                    {
                        await PedidosData.RegistrarEntregaAsync(loc_conexion, request.IdPedido, loc_csaPlanId, loc_estatusEntrega, loc_planMCreado);
                        loc_registrado = true;
                    }
                    catch (Exception excepcionRegistro)
                    {
                        loc_ultimaExcepcion = excepcionRegistro;
                        if (loc_intento < 2)
                        {
                            await Task.Delay(500);
                        }
                    }
                }

                // Only the last exception is logged. The response carries the document id so the
                // delivery already created in the accounting system can be matched to the order.
                if (!loc_registrado)
                {
                    _logger.LogError(loc_ultimaExcepcion, "[CRITICO] Entrega {Documento} generada en BriteVex sin registrar en el pedido {Pedido}", loc_csaPlanId, request.IdPedido);
                    return StatusCode(500, new
                    {
                        success = false,
                        requiereReconciliacion = true,
                        documentId = loc_csaPlanId,
                        message = $"La entrega se genero en BriteVex (documento {loc_csaPlanId}) pero no se registro en el pedido {request.IdPedido}; requiere reconciliacion."
                    });
                }

                // pendienteRestante is 0 when the bridge sent no numeric backlogRestante, which
                // cannot be told apart from a real zero.
                return Ok(new
                {
                    success = true,
                    documentId = loc_csaPlanId,
                    folio = loc_planDocumentId,
                    pedidoCompleto = loc_planMCreado,
                    pendienteRestante = loc_backlogRestante,
                    raw = JsonSerializer.Deserialize<JsonElement>(loc_cuerpo)
                });
            }
            catch (Exception excepcion)
            {
                // Any exception from the try, including bridge timeouts and lookup failures, ends
                // here as a generic 500, and the finally block still runs.
                _logger.LogError(excepcion, "Pedidos {Pedido}: error al generar entrega", request.IdPedido);
                return StatusCode(500, new { success = false, message = "No se pudo generar la entrega." });
            }
            finally
            {
                // The lock holder is disposed first, while the connection it was built on is still
                // open.
                if (loc_candados != null)
                {
                    await loc_candados.DisposeAsync();
                }
                if (loc_conexion != null)
                {
                    await loc_conexion.DisposeAsync();
                }
            }
        }


    }
}
