/*
 * Serves two menu endpoints of the recipe controller, each opening its own connection and
 * answering 501 through SinTabla when the menus table check fails. The detail endpoint loads the
 * header, the lines, a cost engine and per-recipe costs, then builds each line's cost and the menu
 * totals from that one cost map and adds any linked requisition. The activation endpoint refuses
 * deactivation with 409 when the component check reports a hit, updates the menu, and updates the
 * detail rows only after a successful deactivation. Unexpected errors are logged with the menu id
 * and answered with 500.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class RecetarioController : ControllerBase
    {
        /// <summary>Detalle completo de un menú (encabezado + líneas con costo + totales).</summary>
        /// <remarks>
        /// Ruta: id = MenuID.
        /// Respuesta: 200 OK con el menú, sus líneas, los totales y la requisición
        /// vinculada (si existe); 404 si no existe; 501 ante BD sin tablas del recetario.
        /// </remarks>
        [HttpGet("{id:int}")]
        public async Task<IActionResult> Detalle(int id)
        {
            try
            {
                using var conn = Db();
                await conn.OpenAsync();
                // The table check runs before any menu query, so a database without the recipe
                // tables gets 501 instead of failing inside a query.
                if (!await TablaMenusAsync(conn)) return SinTabla();
                var men = await CmRecetario._GetEncabezadoAsync(conn, id);
                if (men == null) return NotFound(new { mensaje = "Menú de recetario no encontrado." });
                // Materialized once because the lines are walked twice, for the line output and
                // for the totals.
                var dets = (await CmRecetario._ListarDetalleAsync(conn, id)).ToList();
                var motor = await CargarMotorAsync(conn);
                // The engine is loaded once and reused for every recipe; the resulting map is
                // keyed by RecetaID.
                var costos = await CostosRecetasAsync(conn, motor, dets.Select(d => d.RecetaID));
                var lineas = dets.Select(d =>
                {
                    // The same RecetaID lookup feeds the totals below, so line costs and totals
                    // rest on one cost entry per recipe.
                    var ck = costos.GetValueOrDefault(d.RecetaID);
                    // Cost stays null when the recipe has no cost data; a gram portion takes
                    // priority, and only without it are quantity and unit used.
                    decimal? linea = ck.r.TieneDatos
                        ? (d.PorcionGr.HasValue ? CmRecetario.CostoLinea(ck.coste, d.PorcionGr.Value, ck.r.DescartaPct)
                            : CmRecetario.CostoLineaKg(ck.coste, d.Qty, d.Unidad, ck.r.DescartaPct)) : null;
                    return new { d.RecetaMenuID, d.Tiempo, d.RecetaID, d.Receta, d.NoReceta,
                        costoKg = ck.coste, costoLinea = linea, descartaPct = ck.r.DescartaPct };
                }).ToList();
                // A requisition id of zero or less is sent as null, meaning no linked requisition.
                var (reqId, reqEstado) = await CmRecetario._RequisicionDeMenuAsync(conn, id);
                return Ok(new
                {
                    menu = new { men.MenuID, men.Nombre, men.IdPlanta, men.Planta,
                        fechaInicio = men.FechaInicio.ToString("yyyy-MM-dd"), men.Dias, men.Comensales, men.PrecioVenta, men.Notas },
                    lineas,
                    totales = Totales(men, dets.Select(d => (d, costos.GetValueOrDefault(d.RecetaID).coste,
                        costos.GetValueOrDefault(d.RecetaID).r.DescartaPct))),
                    requisicionId = reqId > 0 ? reqId : (int?)null,
                    requisicionEstado = reqEstado
                });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error CPRecetarioGet {Id}", id);
                return StatusCode(500, new { mensaje = "Error al obtener el menú de recetario" });
            }
        }

        /// <summary>Activa o desactiva un menú completo junto con su detalle.</summary>
        /// <remarks>
        /// Ruta: <paramref name="id"/> = MenuID. Cuando <c>activo=false</c>, rechaza en 409 si
        /// alguno de los componentes de la cocina está activo por otro tiempo o menú.
        /// Respuesta: 200 OK { ok }; 404 si no existe; 409 si hay bloqueo en activación; 501 sin tabla.
        /// </remarks>
        [HttpPatch("{id:int}/activo")]
        public async Task<IActionResult> CambiarActivo(int id, [FromBody] ActivoReq? req)
        {
            try
            {
                using var conn = Db();
                await conn.OpenAsync();
                if (!await TablaMenusAsync(conn)) return SinTabla();
                // A missing body or a null Activo counts as deactivation, so the component check
                // runs in that case too.
                if (!(req?.Activo ?? false) && await CmRecetario._ExistsComponenteActivoAMenusMAsync(conn, id, 30))
                    return Conflict(new { mensaje = $"No se puede desactivar: alguno de sus componentes está activo por otro tiempo de comida u otro menú." });
                var n = await CmRecetario._SetActivoMenuAsync(conn, id, req?.Activo ?? false, Usuario);
                // The detail rows are updated only when a menu row actually changed and the
                // request deactivates; activation leaves the detail untouched.
                if (n > 0 && !(req?.Activo ?? false))
                    await CmRecetario._SetActivoDetMenuAsync(conn, id, 365);
                // Zero affected rows means no menu had this id, so the answer is 404 even after
                // the earlier checks.
                return n == 0
                    ? NotFound(new { mensaje = "Menú de recetario no encontrado." })
                    : Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error CPRecetarioActivo {Id}", id);
                return StatusCode(500, new { mensaje = "Error al obtener el menú de recetario" });
            }
        }
    }
}
