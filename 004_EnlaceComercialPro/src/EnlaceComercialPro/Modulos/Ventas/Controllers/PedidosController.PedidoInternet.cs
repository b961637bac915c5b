/*
 * Serves a sales order's linked online order, proxied from the bridge service. First it loads the
 * order row and checks access by its assigned employee, then reads the linked online-order id and
 * the employee that online order is assigned to. Every "not available" case answers 200 with
 * success false and flags (notLinked, eliminado, reasignado) rather than an error status. Only
 * when every check passes is the bridge called.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
        // ── /api/pedidos/{id}/internet-order ─────────────
        [HttpGet("{idPedido}/internet-order")]
        public async Task<IActionResult> BuscarOInternetOrder(int idPedido)
        {
            try
            {
                await using var conn = new SqlConnection(_connectionString);

                // No row is treated as unlinked, not as a 404.
                dynamic existe = await PedidoRepository.GetUsrCreateById(conn, idPedido);
                if (existe == null)
                    return Ok(new { success = false, notLinked = true });

                if (!PuedeAccederPedido(Convert.ToInt32(existe.AssignedEmployeeId)))
                    return Forbid();

                // A null or non-positive link id becomes 0 and counts as unlinked.
                long enlaceId = existe.IdInternetOrder == null ? 0L : Convert.ToInt32(existe.IdInternetOrder);
                if (enlaceId <= 0)
                    return Ok(new { success = false, notLinked = true });

                // No value means the online order no longer has an assigned employee, reported as
                // eliminado.
                long? empleadoEnlace = await InternetOrderSessionLookup.GetEmpleadoAsignadoAsync(conn, enlaceId);
                if (!empleadoEnlace.HasValue)
                    return Ok(new { success = false, notLinked = true, eliminado = true });

                if (empleadoEnlace.HasValue && empleadoEnlace.Value != Convert.ToInt32(existe.AssignedEmployeeId))
                {
                    // Resynchronization runs only for AJAX requests; either way the caller gets
                    // reasignado.
                    if (EsPeticionAjax())
                        await SincronizarAsignacionEnlace(conn, idPedido, Convert.ToInt32(existe.AssignedEmployeeId));
                    return Ok(new { success = false, notLinked = true, reasignado = true });
                }

                using var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(15);
                using var response = await client.GetAsync($"/internet_order/{enlaceId}");

                var json = await response.Content.ReadAsStringAsync();
                if (!response.IsSuccessStatusCode)
                    return StatusCode((int)response.StatusCode, new { success = false, message = MensajeBridgeSeguro(json, "No se pudo consultar el pedido de internet.", "Error consultando pedido de internet") });

                // The bridge body is returned as-is, without being re-serialized.
                return Content(json, "application/json");
            }
            catch (Exception ex)
            {
                // Any failure here, including SQL errors and the 15-second timeout, ends as a
                // logged 500.
                _logger.LogError(ex, "[Pedidos] BuscarOInternetOrder: error idPedido={IdPedido}", idPedido);
                return StatusCode(500, new { success = false, message = "Error interno consultando pedido de internet." });
            }
        }
    }
}
