/*
 * Loads one order, checks the caller's access to its company, then asks a bridge HTTP client about
 * the linked kiosk ID. A success body is relayed verbatim as JSON, a bridge failure keeps its
 * status code, and any exception becomes a generic 500.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

public partial class PedidosController : ControllerBase
{
    [HttpGet("abaco/{idPedido}")]
    public async Task<IActionResult> ConsultarEnAbaco(int idPedido)
    {
        try
        {
            using var cn = DapperFactory.Open(_connectionString);
            dynamic? pedido = await ObtenerPedidoAsync(cn, idPedido);

            if (pedido == null)
                return Ok(new { success = false, notLinked = true, message = "Kiosko no asignado al usuario" });

            // A denied caller gets 403 before any remote call is made.
            if (!PuedeAccederSociete(Convert.ToInt64(pedido.IdSociete)))
                return Forbid();

            // Resolve kiosk ID (kasper_id) linked to the pedido
            long? kasperId = pedido.KasperId != null ? Convert.ToInt64(pedido.KasperId) : null;
            // A missing or non-positive ID returns 200 with notLinked, so the bridge only sees
            // positive IDs.
            if (!kasperId.HasValue || kasperId.Value <= 0)
                return Ok(new { success = false, notLinked = true, message = "Kiosko no asignado al usuario" });

            using var http = _bridgeFactory.Create(null);
            http.Timeout = TimeSpan.FromSeconds(25);
            using var resp = await http.GetAsync($"api/orders/{kasperId.Value}");
            var body = await resp.Content.ReadAsStringAsync();
            // A 404 from the bridge, for example, reaches the client as 404 with a message built
            // from the response body.
            if (!resp.IsSuccessStatusCode)
                return StatusCode((int)resp.StatusCode, new { success = false, message = MensajeBridgeSeguro(body, "Error consultando Abaco", "Error consultando Abaco.") });
            return Content(body, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Abaco check failed for pedido {Id}", idPedido);
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { success = false, message = "Error al consultar pedido" });
        }
    }
}
