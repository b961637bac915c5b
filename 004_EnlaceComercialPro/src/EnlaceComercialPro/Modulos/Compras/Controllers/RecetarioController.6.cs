/*
 * Validates a recipe save request and writes it inside one SQL transaction. Name, yield and
 * ingredient lines are checked before any connection opens. Then it confirms the table and every
 * referenced ingredient exist. With a positive RecetaId it updates that recipe and deactivates its
 * old lines; otherwise it inserts a new recipe. The request's lines are then inserted, numbered in
 * order, and the commit returns the recipe id.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

[Route("api/recetario")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("ComprasFlujo.Recetario")]
public partial class RecetarioController : ControllerBase
{
    public async Task<IActionResult> Guardar([FromBody] RecetaReq req)
    {
        var nombre = Limpio(req?.Nombre, 200);
        if (req == null || nombre == null)
            return BadRequest(new { mensaje = "El nombre del producto es obligatorio." });
        if (req.Rendimiento < 1 || req.Rendimiento > 10000)
            return BadRequest(new { mensaje = "Rendimiento fuera de rango." });

        // Lines that are null or have InsumoId of zero or less are dropped silently, so the count
        // checks apply only to the rest.
        var lineas = (req.Lineas ?? new()).Where(l => l != null && l.InsumoId > 0).ToList();
        if (lineas.Count == 0)
            return BadRequest(new { mensaje = "Agrega al menos un insumo." });
        if (lineas.Count > 500)
            return BadRequest(new { mensaje = "Demasiados insumos en la receta." });
        if (lineas.Any(l => l.Cantidad <= 0 || l.Cantidad > 1000000))
            return BadRequest(new { mensaje = "Cantidad de insumo fuera de rango." });

        try
        {
            using var conn = Db();
            await conn.OpenAsync();
            if (!await TablaAsync(conn))
                return SinTabla();

            using var tx = conn.BeginTransaction();
            // Duplicates count once: ids 3, 3, 7 become [3, 7], so ExisteInsumosAsync must report
            // 2.
            var ids = lineas.Select(l => l.InsumoId).Distinct().ToList();
            if (await ExisteInsumosAsync(conn, ids, tx) != ids.Count)
                return BadRequest(new { mensaje = "Uno o más insumos no existen en el catálogo." });

            var categoria = Limpio(req.Categoria, 100)?.ToUpperInvariant();
            var subcategoria = Limpio(req.Subcategoria, 100);
            var notas = Limpio(req.Notas, 500);

            int id;
            // A null or zero RecetaId creates a new recipe.
            if (req.RecetaId is > 0)
            {
                if (await ActualizarRecetaAsync(conn, tx, req.RecetaId.Value,
                        nombre, categoria, subcategoria, req.Rendimiento, notas, Usuario) == 0)
                    return NotFound(new { mensaje = "Receta no encontrada." });
                await DesactivarLineasAsync(conn, tx, req.RecetaId.Value);
                id = req.RecetaId.Value;
            }
            else
            {
                id = await InsertarRecetaAsync(conn, tx, nombre, categoria, subcategoria,
                    req.Rendimiento, notas, Usuario);
            }

            var linea = 0;
            await InsertarLineasAsync(conn, tx, lineas.Select(l => (object)new
            {
                RecetaId = id,
                linea = ++linea,
                l.InsumoId,
                l.Cantidad,
                l.MermaPct,
                l.Notas
            }));
            // Only this commit persists the work; any earlier return or exception leaves it
            // uncommitted.
            tx.Commit();
            return Ok(new { ok = true, recetaId = id });
        }
        catch (Exception e)
        {
            _log.LogError(e, "Error al guardar la receta.");
            return StatusCode(500, new { mensaje = "No se pudo guardar la receta." });
        }
    }
}
