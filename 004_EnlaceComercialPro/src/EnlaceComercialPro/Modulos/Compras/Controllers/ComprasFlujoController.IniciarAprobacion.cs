/*
 * Runs the purchase-order approval start and lists an order's states, all over one SQL connection
 * per request. The approval path checks in order: requisition table, order header, line values,
 * positive total, plant budget and then role. It also derives a history action and groups recipe
 * quantities into cost movements. It then writes the order transition and the movements in one
 * transaction. A helper turns an action's result into a log entry.
 */
using System.Data;
using System.Linq;
using System.Text.Json;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using RecCalc = SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    // ============== POST /oc/{id}/iniciar ==============
    [HttpPost("oc/{id:int}/iniciar")]
    public async Task<IActionResult> IniciarAprobacionAsync(int id)
    {
        try
        {
            using var conn = NC(_connectionString);
            await conn.OpenAsync();
            if (!await TablaReqAsync(conn)) return SinTablaReq();

            var head = await ObtenerCabeceraAsync(conn, id);
            // A header with plant 0 and no folio is treated as a missing order.
            if (head.idPlantaOrigen == 0 && head.refFolio == null) return NotFound(new { mensaje = "OC no encontrada." });

            var lineas = await ObtenerLineasAsync(conn, id);
            var lov = ValidarLovs(lineas);
            if (lov != null) return BadRequest(new { mensaje = lov });

            var total = await TotalOcAsync(conn, id);
            if (total <= 0m) return BadRequest(new { mensaje = "OC sin monto." });

            var prep = await PresupuestoPlantaAsync(conn, head.idPlantaOrigen);
            // With no budget row nothing is blocked; e.g. budget 10000, spent 9500 and total 800
            // leave 500 < 800, so the block applies.
            bool requiereBloqueoMonto = prep.HasValue && (prep.Value.presupuestoMensual - prep.Value.gastado) < total;

            bool esMando = EsMandoCompras();
            bool esEnc = await EsEncargadoPlantaAsync(conn, head.idPlantaOrigen);

            // The budget check runs before the role check, so a plant manager who is not a
            // purchasing lead cannot start an over-budget order; a lead passes both checks.
            if (requiereBloqueoMonto && !esMando)
                return StatusCode(423, new { mensaje = "Excede el presupuesto. Solo mando/dirección puede iniciar." });
            if (!esMando && !esEnc)
                return StatusCode(423, new { mensaje = "No eres encargado de esta planta." });

            // Only a lead can reach here over budget, so "entregando" marks that case; a plant
            // manager without the lead role gets "solicitar".
            string accionHist = requiereBloqueoMonto
                ? "entregando"
                : (esEnc && !esMando ? "solicitar" : "iniciar");

            var motor = await FolioRecetaMotor(conn);
            // An order without a requisition yields no movements and an estimated cost of 0.
            List<(int IdReceta, int Cantidad)> exec = head.idReq.HasValue
                ? await ObtenerLineasExecutorAsync(conn, head.idReq.Value)
                : new List<(int IdReceta, int Cantidad)>();
            var costos = await motor.CostosRecetasAsync(conn, exec.Select(c => c.IdReceta));

            // Quantities are summed per recipe, e.g. lines (7, 2) and (7, 3) become one movement
            // for recipe 7 with quantity 5.
            var movimientos = exec.GroupBy(c => c.IdReceta)
                .Select(grp => LineaMov(grp.Key, grp.Sum(c => c.Cantidad)))
                .ToList();
            decimal costoEstim = movimientos.Sum(m => m.costo ?? 0m);

            using var tx = conn.BeginTransaction();
            var rows = await TransicionOcAsync(conn, tx, id, UsuarioActual, accionHist, Math.Round(costoEstim, 2));
            // Returning here disposes the transaction without a commit, so the transition is not
            // kept.
            if (rows == 0) return Conflict(new { mensaje = "Conflicto de versión." });
            await ReemplazarMovimientosAsync(conn, tx, id, movimientos);
            tx.Commit();

            _logger.LogInformation("iniciar OC por {User}: {Id} ({Acc}) monto={M}",
                UsuarioActual, id, accionHist, total);
            return Ok(new { ok = true, autorizoComo = accionHist, excede = requiereBloqueoMonto });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ComprasFlujo/iniciar OC {Id} falló", id);
            return StatusCode(500, new { mensaje = "No se pudo iniciar la OC." });
        }
    }

    // ============== visibilidad de órdenes entre hijos ==============
    [HttpGet("oc-estados")]
    public async Task<IActionResult> OcEstadosAsync([FromQuery] long ocId)
    {
        try
        {
            using var conn = NC(_connectionString);
            if (!await ExisteOcAsync(conn, ocId)) return NotFound(new { ok = false, error = "Orden no encontrada." });
            // When the columns are absent, an empty list with ok true is returned instead of an
            // error.
            if (!await TieneColumnasOdcReqsAsync(conn)) return Ok(new
            { ok = true, items = Array.Empty<object>() });
            return Ok(new { ok = true, items = await ListarEstadosOdcReqAsync(conn, ocId) });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ComprasFlujo/oc-estados OC {OcId} falló", ocId);
            return StatusCode(500, new { ok = false, error = "No se pudo consultar las órdenes." });
        }
    }

    // -------- bitácora a partir del resultado de la acción --------
    private async Task RegistrarBitacoraResultadoAsync(IActionResult r, string accion, long? ocId,
        long? documentId, decimal? monto, string? detalleOk)
    {
        // A successful result logs detalleOk; a failed one logs its error, or a fixed text when no
        // error was found.
        var (ok, error, _) = InfoResultado(r);
        await RegistrarBitacoraAsync(accion, ocId, documentId, monto, ok,
            ok ? detalleOk : (error ?? "Operación sin detalle."));
    }
}
