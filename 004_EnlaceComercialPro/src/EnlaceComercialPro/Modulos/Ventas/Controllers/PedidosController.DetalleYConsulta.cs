/*
 * Serves order endpoints: one order's detail after an access check, the supply plants a caller may
 * see, an order search by text or period capped at 5000 rows, and a staff-only link from a
 * customer's own code or description to a catalogue product. Each action opens its own
 * SqlConnection from _connectionString and calls query methods on it, or delegates to
 * _pedidosService or HomologSkuAsync. External customers are narrowed to their own client id.
 * Failures are logged and answered with a 500 body.
 */
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Security.Claims;
using static EnlaceComercialPro.Modulos.Ventas.Datos.HomologacionSkuDatos;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
        [HttpGet("detalle/{idPedido}")]
        public async Task<IActionResult> GetDetalle(int idPedido)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // A null result ends in 404 before any access check.
                var pedido = await db.PuedeVerPedidoAsync(idPedido, 6);
                if (pedido == null) return NotFound(new { success = false, message = "Pedido no encontrado" });
                // Access is checked against the client that owns the order, so the detail rows are
                // only read once the caller is allowed that client; otherwise the answer is 403.
                if (!TieneAccesoCliente(Convert.ToInt64(pedido.IdCliente)))
                {
                    return Forbid();
                }
                var filas = await db.GetDetallePedidoAsync(
                    idPedido, EsInterno());
                return Ok(new { success = true, pedido, historial = filas.ToList() });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error GetDetalle idPedido={Id}", idPedido);
                return StatusCode(500, new { success = false, message = "Error al obtener detalle" });
            }
        }



        [HttpGet("consulta")]
        public async Task<IActionResult> GetConsultaPedidos(
            [FromQuery] string? q,
            [FromQuery] string? periodo)
        {
            try
            {
                // ── Normalizar parámetros ──────────────────────────────────────────
                string termino = (q ?? "").Trim();

                // The term is cut to 100 characters before it is used in the pattern or parsed as
                // a number.
                if (termino.Length > 100) termino = termino[..100];

                bool buscaTexto = termino.Length > 0;

                // The period is ignored when text is given, so text searches span all dates; for
                // example LAST gives today minus 10 days, and an unknown or empty value gives
                // null, meaning no date filter.
                DateTime? fechaDesde = buscaTexto ? null : (periodo ?? "").Trim().ToUpperInvariant() switch
                {
                    "LAST"  => DateTime.Today.AddDays(-10),
                    "1M"    => DateTime.Today.AddMonths(-1),
                    "6M"    => DateTime.Today.AddMonths(-6),
                    "1Y"    => DateTime.Today.AddYears(-1),
                    _       => null   // ALL → sin filtro de fecha
                };

                // Texto para filtro LIKE en SP
                string busqueda = $"%{termino.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")}%";

                // Si es número puro, también comparar contra IdPedido exacto
                string numeroStr = termino.TrimStart('C');
                // The LIKE pattern above escapes [ first so the brackets added for % and _ are not
                // escaped again, e.g. A_1 becomes %A[_]1%; here leading C characters are stripped,
                // so C1234 parses to 1234, and any term that is not a positive number sends -1.
                long numeroPed = long.TryParse(numeroStr, out var n) && n > 0 ? n : -1L;

                using var db = new SqlConnection(_connectionString);

                var idCliente = User.ObtenerIdCliente();

                // Keeps an external caller without a client id from sending null as the client
                // filter.
                if (!idCliente.HasValue && EsClienteExterno())
                    idCliente = -1;

                // Reconciliation runs only for AJAX requests and before the query, so the rows
                // read next reflect it.
                if (EsPeticionAjax())
                    await ReconciliarCanceladosAsync(db, idCliente);

                
                // One row over the 5000 cap is requested so truncation can be detected without a
                // count query.
                var data = await db.GetConsultaPedidos(
                    idCliente,
                    limit       : 5001,
                    fechaDesde  : fechaDesde,
                    busquedaOn  : buscaTexto,
                    busqueda    : busqueda,
                    numeroPedido: numeroPed);

                // Conteo total de pedidos encontrados
                var filas = data.ToList();
                var limitado = filas.Count > 5000;
                if (limitado) filas = filas.Take(5000).ToList();

                // The total is only counted when a period filter applies; text searches and ALL
                // report 0.
                int conteoEncontrados = 0;
                if (fechaDesde.HasValue)
                    conteoEncontrados = await db.GetConteoConsultaPedidos(idCliente, fechaDesde);

                // The body is a bare array, so the truncation flag and count travel in headers.
                Response.Headers["X-Result-Limited"]  = limitado ? "true" : "false";
                Response.Headers["X-Result-Encontrados"] = conteoEncontrados.ToString();

                return Ok(filas);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error GetConsultaPedidos");
                return StatusCode(500, new { message = "Error al consultar pedidos" });
            }
        }

        [HttpPost("buscarSkuPorComprador")]
        [RequestSizeLimit(1_048_576)]
        public async Task<IActionResult> BuscarSkuPorComprador([FromBody] HomologacionRequest req)
        {
            if (EsClienteExterno())
                return Forbid();

            // && binds tighter than ||, so the code/description pair is one condition: at least
            // one of them must be non-blank, besides positive ClienteId and LocalProductID.
            if (req == null || req.ClienteId <= 0 ||
                string.IsNullOrWhiteSpace(req.CodigoCliente) && string.IsNullOrWhiteSpace(req.DescripcionCliente) ||
                req.LocalProductID <= 0)
                return BadRequest(new { success = false, message = "ClienteId, al menos un nombre o descripción y un producto son requeridos" });

            // Lengths are checked before trimming, so surrounding whitespace counts toward the 50
            // and 5000 limits.
            if ((req.CodigoCliente ?? "").Length > 50 || (req.DescripcionCliente ?? "").Length > 5000)
                return BadRequest(new { success = false, message = "Longitud de campos excede el máximo" });

            try
            {
                // Only the code is trimmed; the description is passed as received.
                var r = await HomologSkuAsync(
                    _connectionString, req.ClienteId,
                    req.CodigoCliente?.Trim(), req.DescripcionCliente,
                    req.LocalProductID);

                // A failure reported by HomologSkuAsync becomes 400 with its own error text.
                if (!r.Ok) return BadRequest(new { success = false, message = r.Error });

                return Ok(new
                {
                    success          = true,
                    localProductId   = r.ProductID,
                    localProductName = r.ProductName ?? "",
                    localProductKey  = r.ProductKey ?? ""
                });
            }
            catch (Exception ex)
            {
                // An 8-character id ties the response to the log entry without returning exception
                // details.
                var errId = Guid.NewGuid().ToString("N").Substring(0, 8);
                _logger.LogError(ex, "BuscarSkuPorComprador failed. ErrorId={ErrorId}", errId);
                return StatusCode(StatusCodes.Status500InternalServerError, new
                {
                    success = false,
                    message = $"Error al buscar producto. ErrorId={errId}"
                });
            }
        }
    }
}
