/*
 * Two POST endpoints each open a connection, check that the required table and the target row
 * exist, then write inside one transaction that is committed only when every step succeeds. The
 * quote endpoint either removes a quote or stores one with an optional preferred mark. The menu
 * endpoint fills in a default start date and name before duplicating. Any exception is logged with
 * the route id and answered with a generic error.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using SynoBex;
using SynoBex.Modulos.Compras.Modelos;
using SynoBex.Modulos.Compras.Servicios.Recetario;
using static SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo;
using static SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioMenus;

using System;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;

namespace SynoBex.Modulos.Compras.Controllers;

public partial class RecetarioController:ControllerBase
{
    [HttpPost("insumos/{id:int}/cotizacion")]
    public async Task<IActionResult> GuardarCotizacion(int id, [FromBody] CotReq req)
    {
        if (req == null) return BadRequest(new { mensaje = nsj.dltz(11517) });
        // Price limits apply only when nothing is being removed: the price must be above zero and
        // not above the configured bound.
        if (req.QuitarId == null && (req.Precio <= 0m || req.Precio > new decimal((int)nsh.dltr(5547)))) return BadRequest(new { mensaje = nsj.dltz(31386) });
        try
        {
            using var c = Db();
            await c.OpenAsync();
            if (!await TablaAsync(c)) return SinTabla();
            if (!await Mx.ReceTieneItemAsync(c, id, (int)nsh.dltr(28))) return NotFound(new { mensaje = nsj.dltz(31387) });
            // The transaction starts after the read-only checks, and disposing it uncommitted on
            // an exception rolls back every write.
            using var tx = c.BeginTransaction();
            if (req.QuitarId is int quitarId)
            {
                await RecetarioSigmaLib.EliminarInsumoAsync(c, tx, quitarId, id);
            }
            else
            {
                // The preferred-price step runs before the upsert in the same transaction, so both
                // take effect together or not at all.
                if (req.Preferida) await RecetarioSigmaLib.PrecioPreferidoAsync(c, tx, id, (int)nsh.dltr(1293));
                // The price is rounded to four decimals before it is stored.
                await RecetarioSigmaLib.UpsertInsumoAsync(c, tx, id, Limpio(req.Proveedor, (int)nsh.dltr(2949)), Math.Round(req.Precio, 4), req.Preferida, Usuario);
            }
            tx.Commit();
            return Ok(new { ok = true });
        }
        catch (Exception e)
        {
            _log.LogError(e, nsj.dltz(31388), id);
            return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) });
        }
    }

    [HttpPost("menus/{id:int}/duplicar")]
    public async Task<IActionResult> DuplicarMenu(int id, [FromBody] DuplicarReq req)
    {
        try
        {
            using var c = Db();
            await c.OpenAsync();
            if (!await TablaMenusAsync(c)) return SinTabla();
            var menuRow = await Mx.DetId_FechaAsync(c, id);
            if (menuRow == null) return NotFound(new { mensaje = nsj.dltz(31389) });
            // Without a requested date, the copy starts where the source ends: a menu starting on
            // day D with Dias = 7 gets a copy starting on D + 7, with the time dropped.
            DateTime d = (req?.FechaInicio ?? menuRow.FechaInicio.AddDays(menuRow.Dias)).Date;
            // When Limpio yields null, the default name is the source name cut to the length
            // limit, with the formatted start date added between fixed strings.
            string n = Limpio(req?.Nombre, (int)nsh.dltr(5038)) ?? ((menuRow.Nombre.Length > (int)nsh.dltr(2949) ? menuRow.Nombre.Substring(0, (int)nsh.dltr(2949)) : menuRow.Nombre) + nsj.dltz(5236) + d.ToString(nsj.dltz(27493)) + nsj.dltz(8764));
            using var tx = c.BeginTransaction();
            var newId = await Mx.DuplicarAsync(c, tx, id, menuRow, n, d, Usuario);
            tx.Commit();
            return Ok(new { ok = true, menuId = newId });
        }
        catch (Exception e)
        {
            _log.LogError(e, nsj.dltz(31390), id);
            return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) });
        }
    }
}
