/*
 * Turns optional query-string bounds into date-only values, passes them with a new SQL connection
 * to a query helper, and wraps the returned rows in a JSON envelope whose ok flag separates
 * success from failure.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        [HttpGet("ultimas")]
        public async Task<IActionResult> ObtenerUltimasCompras(string? desde, string? hasta)
        {
            try
            {
                // A missing or unparseable value becomes null instead of an error, leaving that
                // bound open; a parsed value with a time of day is cut back to midnight.
                DateTime? fechaDesde = DateTime.TryParse(desde, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d.Date : null;
                DateTime? fechaHasta = DateTime.TryParse(hasta, CultureInfo.InvariantCulture, DateTimeStyles.None, out var h) ? h.Date : null;

                // The connection is disposed when the method exits, on success or exception.
                using var sql = new SqlConnection(_connectionString);
                var items = await Cs.ConsultarUltimasComprasFlujoAsync(sql, fechaDesde, fechaHasta);

                // incluyeIva is always false on this path.
                return Ok(new { ok = true, incluyeIva = false, items });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, CA.j.o(33330));
                return StatusCode(500, new { ok = false, error = CA.j.o(33331) });
            }
        }
    }
}
