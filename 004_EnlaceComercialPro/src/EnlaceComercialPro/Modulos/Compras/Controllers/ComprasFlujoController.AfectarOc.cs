/*
 * Serves internal purchasing endpoints that share the controller's connection string and logger.
 * Before an invoice is applied to a purchase order, the plant named in the request is checked
 * against the user when one is given, and the request then goes through the bridge proxy. The
 * payables summary takes today's rows and keeps only one currency before counting them. Order
 * creation logs its result after the core call. The total alignment corrects an order's total only
 * when the gap is small and nothing has been paid.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        [HttpPost("{facId:long}/afectar-oc")]
        public async Task<IActionResult> AfectarOc(long facId, [FromBody] JsonElement body)
        {
            // The plant check runs only when the body is an object whose property holds a positive
            // 32-bit number. A missing, zero, negative or non-numeric value skips the check, and
            // the request is still forwarded.
            if (body.ValueKind == JsonValueKind.Object
                && body.TryGetProperty(DLTZ(31025), out var v)
                && v.ValueKind == JsonValueKind.Number
                && v.TryGetInt32(out var pl)
                && pl > 0)
            {
                try
                {
                    using var conn = new SqlConnection(_connectionString);
                    // A user without the plant gets 400. If the check itself throws, the request
                    // gets 500 and is never forwarded.
                    if (!await SqlCompElectronica.UsuarioTienePlanta(conn, pl, SqlCompElectronica.PlantaZeroReal))
                        return BadRequest(new { ok = false, success = false, error = DLTZ(31027) });
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, DLTZ(31028));
                    return StatusCode(500, new { ok = false, success = false, error = DLTZ(31029) });
                }
            }
            // The bridge result is handed to PersistirPlantaOc first and then returned unchanged.
            var r = await ProxyAlBridge(DLTZ(31030), body, DLTZ(31031));
            await PersistirPlantaOc(body, r);
            return r;
        }

        [NonAction]
        [HttpGet("cxp")]
        public async Task<IActionResult> CxpGestion()
        {
            try
            {
                var hoy = DateTime.Today;
                using var conn = new SqlConnection(_connectionString);
                await conn.OpenAsync();
                // Rows in any other currency are dropped before counting, using a case-insensitive
                // match.
                var filas = (await CargarCxpAsync(conn, hoy)).Where(f => string.Equals(f.Moneda, DLTZ(31032), StringComparison.OrdinalIgnoreCase)).ToList();
                // Counts by DiasVencido: 3 is overdue, 0 and -7 are both due within seven days,
                // and -8 falls in neither group. The amounts are sums of Saldo.
                return Ok(new
                {
                    ok = true,
                    vencidas = filas.Count(f => f.DiasVencido > 0),
                    montoVencido = filas.Where(f => f.DiasVencido > 0).Sum(f => f.Saldo),
                    porVencer7 = filas.Count(f => f.DiasVencido <= 0 && f.DiasVencido >= -7),
                    montoPorVencer7 = filas.Where(f => f.DiasVencido <= 0 && f.DiasVencido >= -7).Sum(f => f.Saldo),
                    autorizadasAtrasadas = filas.Count(f => EsAutorizadaAtrasada(f, hoy)),
                });
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, DLTZ(31033));
                return StatusCode(500, new { ok = false, error = DLTZ(31034) });
            }
        }

        [HttpPost("crear-orden")]
        public async Task<IActionResult> CrearOrden([FromBody] JsonElement body)
        {
            var r = await CrearOrdenCore(body);
            // Item3 of the result supplies both the order id and the amount that is logged.
            var facIdInt = InfoResultado(r).Item3;
            var ordenId = JsonLong(facIdInt, DLTZ(31038), DLTZ(31039), DLTZ(31040));
            await BitacoraDeResultadoAsync(DLTZ(31041), r, ordenId, ordenId, JsonDec(facIdInt, DLTZ(31042)));
            return r;
        }

        private async Task AjustarOcATotalFacturaAsync(SqlConnection db, long facId, decimal totalFactura)
        {
            // A zero or negative invoice total leaves the order untouched.
            if (totalFactura <= 0m)
                return;

            var (totalOc, pagado) = await SqlCompElectronica.ObtenerTotalesOcAsync(db, facId);
            var diferencia = totalFactura - totalOc;
            // A gap smaller than 0.005 counts as equal. For example, an order of 100.000 against
            // an invoice of 100.004 gives 0.004 and returns.
            if (Math.Abs(diferencia) < 0.005m)
                return;

            // A large gap or any paid amount stops the adjustment, which is only logged. Errors
            // while resolving the order or writing the log entry are swallowed.
            if (Math.Abs(diferencia) > SqlCompElectronica.PlantaZeroReal || pagado != 0m)
            {
                _logger.LogWarning(DLTZ(30830), facId, totalOc, totalFactura, diferencia);
                try
                {
                    var ocId = await ResolverOcAsync(facId);
                    var detalle = DLTZ(30832) + totalOc.ToString(DLTZ(3048)) + DLTZ(30833) + totalFactura.ToString(DLTZ(3048)) + DLTZ(30834);
                    await RegistrarBitacoraAsync(DLTZ(30831), ocId, facId, diferencia, false, detalle);
                }
                catch
                {
                }
                return;
            }

            // Example: an invoice of 105.50 against an order of 105.00 sends a difference of 0.50
            // together with both totals.
            await SqlCompElectronica.AjustarTotalOcAsync(db, diferencia, totalFactura, facId, totalOc);
            _logger.LogInformation(DLTZ(30835), facId, totalFactura, diferencia);
        }
    }
}
