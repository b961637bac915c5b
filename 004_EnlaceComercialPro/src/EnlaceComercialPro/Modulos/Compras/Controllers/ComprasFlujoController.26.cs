/*
 * Serves three purchasing endpoints: a supplier record search, linking an origin record to a
 * resolved destination while recording the acting user, and a report for a date range that
 * compares expected recipe consumption from menus against purchases. Each action creates its own
 * SqlConnection from _connectionString. Any exception is logged and returned as a 500 response
 * with a generic message. The report reads products, the menus in the range with their detail
 * rows, recipe costs and purchases, and then builds one row per product.
 */
using System.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using EnlaceComercialPro.Modulos.Comercial.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Globalization;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    [HttpGet("proveedores")]
    public async Task<IActionResult> Proveedores(long proveedorId, string? q)
    {
        // A non-positive proveedorId returns an empty list with ok=true rather than an error, and
        // no connection is created.
        if (proveedorId <= 0) return Ok(new { ok = true, items = Array.Empty<object>() });
        try
        {
            // The connection is not opened here, unlike the other actions, so the search helper
            // receives it closed.
            using var db = new SqlConnection(_connectionString);
            return Ok(new { ok = true, items = await BuscarProveedoresAsync(db, proveedorId, q) });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en compras-flujo/proveedores");
            return StatusCode(500, new { ok = false, error = "Error interno al buscar proveedor." });
        }
    }

    [HttpPost("ligar")]
    public async Task<IActionResult> Ligar([FromBody] JsonElement body)
    {
        try
        {
            // A missing or non-integer value falls back to 0, which the check below rejects. A
            // body that is not a JSON object makes TryGetProperty throw, which ends in a 500
            // response.
            long origenId = body.TryGetProperty("origenId", out var o) && o.TryGetInt64(out var ov) ? ov : 0;
            long destinoId = body.TryGetProperty("destinoId", out var d) && d.TryGetInt64(out var dv) ? dv : 0;
            if (origenId <= 0 || destinoId <= 0)
                return BadRequest(new { ok = false, error = "Datos incompletos." });

            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            // The destination is resolved first, and a result of 0 or less becomes a 404 before
            // anything is linked.
            long resueltoId = await ResolverDestinoAsync(db, destinoId);
            if (resueltoId <= 0)
                return NotFound(new { ok = false, error = "No se encontró el registro destino." });

            // An unauthenticated request is recorded with an empty user name.
            var usuario = User?.Identity?.Name ?? "";
            await LigarAsync(db, origenId, resueltoId, usuario);
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en compras-flujo/ligar");
            return StatusCode(500, new { ok = false, error = "Error interno al ligar." });
        }
    }

    [HttpGet("recetas-vs-compras")]
    public async Task<IActionResult> RecetasVsCompras(DateTime? desde, DateTime? hasta)
    {
        var inicio = (desde ?? new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1)).Date;
        // Without hasta, the range ends one day before the same day of the next month, so a desde
        // on the 10th ends on the 9th.
        var fin = (hasta ?? inicio.AddMonths(1).AddDays(-1)).Date;
        // Errors here use a mensaje field, not the ok/error shape used by the other actions.
        if (fin < inicio || (fin - inicio).TotalDays > 366)
            return BadRequest(new { mensaje = "Rango de fechas inválido." });

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            // If the required table is missing, the action returns early with the SinTablaReq
            // response.
            if (!await TablaReqAsync(db)) return SinTablaReq();

            var productos = await ProductosAsync(db);
            var menus = await MenusPeriodoAsync(db, inicio, fin);
            var menuIds = menus.Select(m => m.Item1).ToList();
            // With no menus, the detail query is skipped, so it never receives an empty id list.
            var det = menuIds.Count == 0
                ? new List<(int, int, int)>()
                : await DetalleMenusAsync(db, menuIds);
            var motor = await CargarMotorAsync(db, null);
            var costos = await motor.CostosRecetasAsync(db, det.Select(x => x.Item2), null);
            var compras = await ComprasPeriodoAsync(db, inicio, fin);

            // Products with no menus and no orders are left out of the report.
            var items = productos
                .Select(p => FilaReporte(p, menus, det, costos, compras))
                .Where(x => x.menus > 0 || x.ordenes > 0)
                .ToList();

            return Ok(new
            {
                desde = inicio.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                hasta = fin.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                items
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en compras-flujo/recetas-vs-compras");
            return StatusCode(500, new { mensaje = "Error interno." });
        }
    }

    /// <summary>
    /// A document counts as valid when its state is 0 or greater, and a negative state means
    /// invalid.
    /// </summary>
    private static async Task<bool> DocumentoValidoAsync(SqlConnection db, SqlTransaction tx, long docId)
        => await EstadoDocumentoAsync(db, tx, docId) >= 0;
}
