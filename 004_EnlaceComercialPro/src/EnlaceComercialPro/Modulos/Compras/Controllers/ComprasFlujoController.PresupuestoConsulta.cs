/*
 * Serves one GET that builds a monthly budget-versus-spend panel for a single axis. After
 * normalizing the axis and period, it opens one connection, checks that the budget table exists,
 * then loads the axis catalog, this month's and last month's consumption, and the month's budgets,
 * each keyed by axis id. Every catalog entry is merged with its consumption and budget into a row
 * with derived remaining amount, percentage and status. Consumption under id 0 or under ids not in
 * the catalog is pooled as unassigned, and totals and status counts come from the same data.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    [HttpGet("presupuesto")]
    public async Task<IActionResult> ObtenerPresupuesto(string eje, int anio, int mes)
    {
        try
        {
            var ejeN = EjeValido(eje);
            if (ejeN == null) return BadRequest(new { ok = false, error = "Selecciona un eje valido." });
            var hoy = DateTime.Today;
            // An out-of-range year or month is replaced by today's value instead of being
            // rejected, and each is checked separately: anio=2024, mes=13 keeps 2024 with the
            // current month.
            if (anio < 2000 || anio > 2100) anio = hoy.Year;
            if (mes < 1 || mes > 12) mes = hoy.Month;

            // The period is half-open, from desde up to but not including hasta; for 2024-12 that
            // is 2024-12-01 to 2025-01-01.
            var desde = new DateTime(anio, mes, 1);
            var hasta = desde.AddMonths(1);

            using var cn = new SqlConnection(_connectionString);
            await cn.OpenAsync();

            // When the budget table is absent the reply is a 200 with ok=false, not an error
            // status.
            if (!await EnlaceComercialPro.Modulos.Plataforma.Datos.EsquemaDatos.ExisteTablaAsync(cn, "ComprasFlujoPresupuesto"))
                return Ok(new { ok = false, error = "El modulo Flujo de Compras no esta instalado en esta base." });

            var catalogo = await PresupuestosDao.ListarCatalogoAsync(cn, ejeN);
            // ToDictionary throws on a repeated IdEje, and the catch below turns that into a 500.
            var consumo  = (await PresupuestosDao.ListarConsumoAsync(cn, ejeN, desde, hasta))
                               .ToDictionary(x => x.IdEje);
            // The previous-month window runs from the first of the prior month up to desde, and
            // only its committed amount is kept.
            var consumoAnt = (await PresupuestosDao.ListarConsumoAsync(cn, ejeN, desde.AddMonths(-1), desde))
                               .ToDictionary(x => x.IdEje, x => x.Comprometido);
            // Keyed by Item1, the axis id. Item2 is the amount, Item3 the notes and Item4 the last
            // editor, as read below.
            var presup = (await PresupuestosDao.ListarPresupuestosAsync(cn, ejeN, anio, mes))
                               .ToDictionary(x => x.Item1);

            var filas = catalogo.Select(c =>
            {
                consumo.TryGetValue(c.Id, out var q);
                var tienePresup = presup.TryGetValue(c.Id, out var p);
                decimal comprometido = q?.Comprometido ?? 0m;
                decimal? importe = tienePresup ? p.Item2 : null;
                // Without a budget this stays null. It goes negative when overspent: a budget of
                // 1000 with 1200 committed gives -200.
                decimal? disponible = importe.HasValue ? importe.Value - comprometido : null;
                // A zero budget leaves pct null, which avoids dividing by zero. 750 committed
                // against 1000 gives 75.0.
                decimal? pct = importe.HasValue && importe.Value != 0
                    ? Math.Round(comprometido / importe.Value * 100m, 1) : null;
                // Checks run in order: no budget, then over budget, then 80% or more. With a zero
                // budget, any positive commitment is "excedido", and anything else falls through
                // to "ok" because a null pct fails the comparison.
                string estado = !importe.HasValue
                    ? (comprometido != 0m ? "sin_presupuesto" : "sin_datos")
                    : comprometido > importe.Value ? "excedido"
                    : pct >= 80m ? "alerta"
                    : "ok";
                // pendiente is committed minus invoiced, and 0 when the id has no consumption.
                // anterior falls back to 0.
                return new
                {
                    id          = c.Id,
                    nombre      = c.Nombre,
                    codigo      = c.Codigo,
                    presupuesto = importe,
                    notas       = tienePresup ? p.Item3 : null,
                    actualizadoPor = tienePresup ? p.Item4 : null,
                    comprometido,
                    pendiente   = q?.Comprometido - (q?.Facturado ?? 0m) ?? 0m,
                    numOrdenes  = q?.NumOrdenes ?? 0,
                    disponible,
                    pctEjecucion= pct,
                    estado,
                    anterior    = consumoAnt.TryGetValue(c.Id, out var ant) ? ant : 0m
                };
            }).ToList();

            // Fila sin asignar (no esta en el catalogo actual pero hay datos)
            consumo.TryGetValue(0, out var qSin);
            var idsCat = new HashSet<int>(catalogo.Select(c => c.Id));
            // Orphans are consumption ids other than 0 that the current catalog does not list.
            var huerfanos = consumo.Values.Where(c => c.IdEje != 0 && !idsCat.Contains(c.IdEje)).ToList();

            decimal totalPresup = filas.Where(f => f.presupuesto.HasValue).Sum(f => f.presupuesto!.Value);
            // This sum includes unassigned and orphan spend. The next one covers only rows with a
            // budget and is the base for the overall percentage.
            decimal totalComprometido = consumo.Values.Sum(x => x.Comprometido);
            decimal totalEjecucion = filas.Where(f => f.presupuesto.HasValue).Sum(f => f.comprometido);

            // sinAsignar adds the id-0 entry to all orphans. The overall pct is rounded to one
            // decimal and is null when the budget total is zero.
            return Ok(new
            {
                ok = true,
                eje = ejeN,
                anio, mes,
                puedeEditar = EsMandoCompras(),
                filas,
                sinAsignar = new
                {
                    numOrdenes   = (qSin?.NumOrdenes  ?? 0)   + huerfanos.Sum(h => h.NumOrdenes),
                    comprometido = (qSin?.Comprometido ?? 0m) + huerfanos.Sum(h => h.Comprometido),
                    facturado    = (qSin?.Facturado    ?? 0m) + huerfanos.Sum(h => h.Facturado)
                },
                totales = new
                {
                    presupuesto  = totalPresup,
                    comprometido = totalComprometido,
                    comprometidoConPresupuesto = totalEjecucion,
                    facturado    = consumo.Values.Sum(x => x.Facturado),
                    pct          = totalPresup != 0 ? (decimal?)Math.Round(totalEjecucion * 100m / totalPresup, 1) : null,
                    excedidos    = filas.Count(f => f.estado == "excedido"),
                    enAlerta     = filas.Count(f => f.estado == "alerta"),
                    sinPresupuestoConGasto = filas.Count(f => f.estado == "sin_presupuesto")
                }
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ComprasFlujo > panel eje/forecast fallo");
            return StatusCode(500, new { ok = false, error = "Error al consultar presupuestos." });
        }
    }
}
