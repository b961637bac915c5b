/*
 * Serves per-customer ordering data over HTTP GET, plus one POST that re-checks the pending-order
 * tray. Every action first checks the customer with ClientePermitido and returns Forbid before
 * touching the database. Some actions call the injected orders service. Others open a per-request
 * SqlConnection and hand it to PedidoRecomendacionHelper, which disposes with the action. Any
 * exception becomes a 500, but the error body is a plain string in some actions and a JSON object
 * in others, so callers must handle both shapes.
 */
using System.Linq;
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceSuite.Shared.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {


        [HttpGet("sugerencias/{clienteId}")]
        public async Task<IActionResult> GetSugerenciaPrecio(int clienteId)
        {
            if (!ClientePermitido(clienteId)) return Forbid();

            try
            {
                using var conn = new SqlConnection(_connectionString);
                // The connection is passed to the helper unopened and is disposed when the action
                // returns.
                var jsonArray = await PedidoRecomendacionHelper.ObtenerRecomendacionClienteAsync(conn, clienteId, 4);
                // A null helper result is replaced with the literal "[]", so the nombre property
                // is always a string and never null.
                return Ok(new { nombre = jsonArray ?? "[]" });
            }
            catch (Exception ex)
            {
                HttpContext.LogEx(ex, nameof(PedidosController), "GetRecomendacionesPedido");
                return StatusCode(500, "Error interno");
            }
        }






        [HttpGet("ordenes-pedido/{clienteId}")]
        public async Task<IActionResult> GetOrdenesPedido(int clienteId)
        {
            if (!ClientePermitido(clienteId)) return Forbid();

            try
            {
                // The same connection is used for the optional reconciliation and for the tray
                // read, so both run on one connection.
                using var conn = new SqlConnection(_connectionString);

                // 👤 Usuario actual para filtro por propietario
                var usuarioId = User.Claims.FirstOrDefault(c => c.Type == "UsuarioId")?.Value;
                // This can be null when the request has no named identity, and it is passed to the
                // helper unchanged.
                var usuarioNombre = User.Identity?.Name;

                // 🌐 Si la petición viene desde jQuery (AJAX), reconciliar bajas Helisa primero
                if (EsPeticionAjax())
                {
                    // Cancellations are synced before the read so the returned tray already
                    // reflects them. If this step throws, the catch returns 500 and no tray is
                    // read. Requests that EsPeticionAjax rejects skip the sync and read the tray
                    // as stored.
                    await ReconciliarCanceladosAsync(conn, clienteId);
                }

                // 📋 Leer la bandeja filtrada
                var ordenes = await PedidoRecomendacionHelper.ObtenerOrdenesPedidoAsync(
                    conn,
                    clienteId,
                    usuarioNombre,
                    string.Equals(usuarioId, "1", StringComparison.Ordinal));

                // ToList materializes the sequence before the connection is disposed at the end of
                // this scope.
                return Ok(ordenes.ToList());
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "❌ Error en GetOrdenesPedido para ClienteId={ClienteId}", clienteId);
                return StatusCode(500, new { message = "Error al obtener las órdenes de pedido" });
            }
        }

        [HttpPost("ordenes-pedido/{clienteId}/blindaje")]
        public async Task<IActionResult> RecalcularBlindajeOrdenes(int clienteId)
        {
            if (!ClientePermitido(clienteId)) return Forbid();

            try
            {
                using var conn = new SqlConnection(_connectionString);
                var usuarioId = User.Claims.FirstOrDefault(c => c.Type == "UsuarioId")?.Value;
                var usuarioNombre = User.Identity?.Name;
                // The same user name and exact-"1" flag are computed as in GetOrdenesPedido, so
                // both endpoints see the same scope of tray records.
                var resumen = await PedidoRecomendacionHelper.RecalcularRegistrosBandejaAsync(
                    conn,
                    clienteId,
                    usuarioNombre,
                    string.Equals(usuarioId, "1", StringComparison.Ordinal));
                // A null summary falls back to the fixed text "Bandeja revisada.", so token is
                // never null on success.
                return Ok(new { ok = true, token = resumen ?? "Bandeja revisada." });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "❌ Error en RecalcularBlindajeOrdenes para ClienteId={ClienteId}", clienteId);
                // The failure body carries only ok=false, with no message, unlike the success
                // body.
                return StatusCode(500, new { ok = false });
            }
        }

        [HttpGet("recomendaciones/{clienteId}")]
        public async Task<IActionResult> GetRecomendacionesPedido(int clienteId)
        {
            if (!ClientePermitido(clienteId)) return Forbid();

            try
            {
                using var conn = new SqlConnection(_connectionString);
                // The helper receives the same fixed argument 4 as GetSugerenciaPrecio, and its
                // result is returned without a null fallback.
                var recomendaciones = await PedidoRecomendacionHelper.ObtenerRecomendacionesPedidoAsync(conn, clienteId, 4);
                return Ok(recomendaciones);
            }
            catch (Exception ex)
            {
                // This log line records no client id, unlike the other structured error logs here.
                _logger.LogError(ex, "❌ Error en GetRecomendacionesPedido");
                return StatusCode(500, new { message = "Error al obtener recomendaciones" });
            }
        }
    }
}
