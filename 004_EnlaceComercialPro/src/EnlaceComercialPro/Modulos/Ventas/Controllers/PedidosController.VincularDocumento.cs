/*
 * Two private helpers of the orders controller. The first posts a document id and a business
 * entity id as JSON to a bridge HTTP client and turns the outcome into a success flag, an
 * HTTP-style status and a message. The second reads a docId from an order's detail JSON and
 * returns it only after checking that document's business entity and that no other order holds it,
 * returning 0 otherwise. Both catch their failures, so callers branch only on the returned values.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Net.Http;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
        /// <summary>
        /// Pide al puente que vincule el documento con la entidad de negocio.
        /// Nunca lanza excepciones: siempre retorna (éxito, código de estado, mensaje).
        /// </summary>
        private async Task<(bool Ok, int Status, string Mensaje)> VincularDocumentoEnPuenteAsync(long documentId, long businessEntityId)
        {
            try
            {
                using var http = _bridgeFactory.Create(null);
                // If this 30-second limit expires, the request is cancelled with a
                // TaskCanceledException, which the catch below turns into a 504.
                http.Timeout = TimeSpan.FromSeconds(30);
                using var contenido = new StringContent(
                    JsonSerializer.Serialize(new { documentId, businessEntityId }),
                    Encoding.UTF8,
                    "application/json");
                using var respuesta = await http.PostAsync("api/documentos/vincular", contenido);
                var cuerpo = await respuesta.Content.ReadAsStringAsync();

                var exito = false;
                string? mensaje = null;
                try
                {
                    // A blank body is parsed as "{}", so a 2xx response with no body has no
                    // success property and falls through to the status mapping.
                    using var json = JsonDocument.Parse(string.IsNullOrWhiteSpace(cuerpo) ? "{}" : cuerpo);
                    // Success needs both a 2xx status and a literal JSON true in "success"; a
                    // string "true" or the number 1 counts as failure.
                    exito = respuesta.IsSuccessStatusCode
                        && json.RootElement.TryGetProperty("success", out var ok)
                        && ok.ValueKind == JsonValueKind.True;
                    // The message is read even when the call failed, so the bridge's own text can
                    // be returned for a 409 or another error.
                    if (json.RootElement.TryGetProperty("message", out var msg) && msg.ValueKind == JsonValueKind.String)
                        mensaje = msg.GetString();
                }
                catch
                {
                    // Respuesta no JSON: se evalúa solo por el código de estado.
                }

                if (exito) return (true, 200, "");

                var codigo = (int)respuesta.StatusCode;
                if (codigo == 409)
                    return (false, 409, mensaje ?? "El documento ya está vinculado.");
                // A 401 from the bridge is reported to the caller as 502, not passed on as 401.
                if (codigo == 401)
                    return (false, 502, "El puente rechazó la autenticación.");
                // Any other status lands here, including a 2xx response without success true.
                return (false, 502, mensaje ?? "El puente no pudo vincular el documento.");
            }
            catch (TaskCanceledException)
            {
                return (false, 504, "Tiempo de espera agotado con el puente.");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al vincular el documento {DocumentId} en el puente", documentId);
                return (false, 502, "Error de comunicación con el puente.");
            }
        }

        /// <summary>
        /// Lee el id de documento guardado en el detalle del pedido y lo retorna
        /// solo si pertenece a la misma entidad de negocio del pedido y ningún
        /// otro pedido lo tiene asignado. En cualquier otro caso retorna 0.
        /// </summary>
        private async Task<long> ResolverDocumentoVinculadoAsync(SqlConnection db, int idPedido, long pedidoBe, string? detalleJson)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(detalleJson)) return 0;

                var doc = JsonSerializer.Deserialize<JsonElement>(detalleJson);
                if (doc.ValueKind != JsonValueKind.Object || !doc.TryGetProperty("docId", out var docIdElement))
                    return 0;

                long docId = 0;
                // The docId may be a JSON number or a numeric string, e.g. "123" gives 123; 12.5
                // fails TryGetInt64 and leaves docId at 0.
                if (docIdElement.ValueKind == JsonValueKind.Number && docIdElement.TryGetInt64(out var numero))
                    docId = numero;
                else if (docIdElement.ValueKind == JsonValueKind.String && long.TryParse(docIdElement.GetString(), out var texto))
                    docId = texto;

                if (docId <= 0) return 0;

                var info = await LeerDocLorlerelAsync(db, docId);
                // The document must exist and belong to the order's own business entity.
                if (info == null || info.BusinessEntityID != pedidoBe) return 0;

                // Other orders are counted while excluding idPedido, so if any other order holds
                // this docId the result is 0.
                var otrosPedidos = await db.ContarOtrosPedidosConDocumentoAsync(idPedido, docId);
                return otrosPedidos > 0 ? 0 : docId;
            }
            catch (Exception ex)
            {
                // Malformed detail JSON throws from Deserialize and ends here, giving 0 with a
                // warning.
                _logger.LogWarning(ex, "No se pudo resolver el documento vinculado del pedido {IdPedido}", idPedido);
                return 0;
            }
        }
    }
}
