/*
 * Copies an existing sales order into a new one over one SQL connection. The action checks access
 * and rebuilds the order lines into a canonical {"partidas": [...]} document. It then builds notes
 * that point back to the source order and, in that order, creates the new order, restores stock
 * and writes an audit entry. The two private helpers supply a fallback user id of 1 and release
 * cancelled invoices before recalculating. Audit and invoice-release failures are only logged,
 * while any other failure becomes a 500.
 */
using System;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
        private static async Task<int> ResolverIdUsuarioSistemaAsync(SqlConnection db)
        {
            try
            {
                int? id = await UsuariosHelper.ObtenerIdUsuarioSistemaAsync(db);
                return id is > 0 ? id.Value : 1;
            }
            catch
            {
                return 1;
            }
        }

        private async Task LiberarFacturasYRecalcularAsync(SqlConnection db, long? cid)
        {
            try
            {
                // A release failure is logged and swallowed so the recalculation still runs;
                // errors from the recalculation propagate to the caller.
                await LiberarFacturasCanceladasAsync(db, cid, null);
            }
            catch (Exception fx) { _logger.LogWarning(fx, "[PedidosApi] No se pudieron liberar las facturas canceladas."); }

            await FacturasHelper.RecalcularAsync(db, cid);
        }

        // POST api/pedidos/{id}/reactivar
        [HttpPost("{idPedido}/reactivar")]
        public async Task<IActionResult> Reactivar(int idPedido)
        {
            // External clients are refused, and non-positive ids are rejected, before any
            // connection is opened.
            if (EsClienteExterno()) return Forbid();
            if (idPedido <= 0) return BadRequest(new { success = false, message = "Pedido inválido." });
            try
            {
                using var db = new SqlConnection(_connectionString);

                dynamic? pedido = await PedidosLegacyHelper.ObtenerPedidoAsync(db, idPedido);
                if (pedido == null) return NotFound(new { success = false, message = "Pedido no encontrado." });
                // Access is checked against the source order's customer before anything is copied.
                if (!PuedeAccederCliente(Convert.ToInt32(pedido.id_cliente))) return Forbid();

                // A null value becomes "[]", which parses as an empty array and still goes through
                // canonicalization.
                string dtsJson = (string?)pedido.datos_json ?? "[]";

                string nuevoDtsJson;
                try
                {
                    var node = JsonNode.Parse(dtsJson);
                    JsonArray? arr = node as JsonArray;
                    // Either a bare array or an object carrying a "partidas" array is accepted;
                    // anything else is a 400.
                    if (arr is null) arr = (node as JsonObject)?["partidas"] as JsonArray;
                    if (arr is null) return BadRequest(new { success = false, message = "Formato dtsjson inválido." });
                    // A non-null return is the error text; on success canonArr holds the
                    // normalized lines.
                    string? cN = CanonizarPartidas(arr, out var canonArr);
                    if (cN is not null) return BadRequest(new { success = false, message = "Formato dts inválido: " + cN });
                    // The output is always the object form, whatever shape the input had.
                    nuevoDtsJson = new JsonObject { ["partidas"] = canonArr }.ToJsonString();
                }
                catch (JsonException) { return BadRequest(new { success = false, message = "Formato dtsjson inválido." }); }

                // Notes are split into non-empty lines, lines with the three prefixes are dropped
                // case-insensitively, and the rest are joined with "!", so "x\r\nA:15:30:0|y\nz"
                // gives "x!z". DefaultIfEmpty keeps Aggregate from throwing when no line survives.
                string numLin = ((string?)pedido.observaciones ?? "").Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                    .Where(l => !l.StartsWith("A:15:30:0|", StringComparison.OrdinalIgnoreCase)
                             && !l.StartsWith("A:15:30:0003|", StringComparison.OrdinalIgnoreCase)
                             && !l.StartsWith("A:15:30:0004|", StringComparison.OrdinalIgnoreCase))
                    .DefaultIfEmpty("").Aggregate((a, b) => a + "!" + b);
                string txtV = $"FACVAR:PEDIDO_CLIENTE:{idPedido}";
                // For order 42 with kept notes "x!z" the text is "FACVAR:PEDIDO_CLIENTE:42!x!z",
                // and it is cut to 500 characters.
                if (!string.IsNullOrWhiteSpace(numLin)) txtV = txtV + "!" + numLin;
                // Asegurar límites
                if (txtV.Length > 500) txtV = txtV.Substring(0, 500);

                string nombreUsuario = User.Identity?.Name ?? "__SYSTEM__";

                int idCliente = (int)pedido.id_cliente;
                string folio = (string?)pedido.folio ?? "";
                decimal ivaFlag = (decimal)(pedido.iva ?? 0m);

                // 1) Crear el pedido
                int idPed = await PedidosLegacyHelper.UpsertPedidoAsync(db, idCliente, folio, txtV, nuevoDtsJson, nombreUsuario, ivaFlag);

                // 2) Inventario
                await InventarioPedidosHelper.RestaurarAsync(db, idPed, null);

                // 3) Auditoría
                try
                {
                    // The audit text carries only the source reference, not the copied notes.
                    await PedidoAuditHelper.RegistrarAsync(db, idPed, nombreUsuario, $"FACVAR:PEDIDO_CLIENTE:{idPedido}");
                }
                catch (Exception ax) { _logger.LogWarning(ax, "[PedidosApi] Reactivar: auditoría pedido={Id}", idPed); }

                return Ok(new { success = true, nuevoId = idPed, message = $"Pedido #{idPed} reactivado." });
            }
            catch (Exception ex)
            {
                // Failures from order creation or stock restore end up here and are reported as a
                // 500.
                _logger.LogError(ex, "[PedidosApi] Reactivar error ped={Id}", idPedido);
                return StatusCode(500, new { success = false, message = "Error al reactivar el pedido." });
            }
        }
    }
}
