/*
 * Validates a request to add or remove a product's unit equivalence, then checks the table and the
 * product's base unit before writing through RecetarioDatos. Every rejection returns before any
 * write, and any exception becomes a logged 500.
 */
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class RecetarioController : ControllerBase
{
    public record EquivUnidadReq(string Unidad, decimal Factor, bool Quitar);

    // POST /api/recetario/{id:int}/equivalencia — agrega o quita una equivalencia de unidad del producto.
    [HttpPost("{id:int}/equivalencia")]
    public async Task<IActionResult> Equivalencia(int id, [FromBody] EquivUnidadReq? req)
    {
        // Trimming and upper-casing first means " kg " becomes "KG", which fails the
        // three-character check; a missing body or unit yields null.
        var unidad = req?.Unidad?.Trim().ToUpperInvariant();
        if (req == null || unidad == null || unidad.Length != 3)
            return BadRequest(new { mensaje = "unidad_invalida" });
        // Factor is checked only when adding, so a removal may send any factor; accepted values
        // lie in (0, 999999999].
        if (!req.Quitar && (req.Factor <= 0 || req.Factor > 999999999m))
            return BadRequest(new { mensaje = "factor_invalido" });

        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            if (!await TablaAsync(cn))
                return SinTabla();

            // La unidad base del producto no puede tener equivalencia consigo misma.
            var unidadBase = await RecetarioDatos.UnidadBaseAsync(cn, id);
            // A null base unit is treated as the product not existing.
            if (unidadBase == null)
                return NotFound(new { mensaje = "no_encontrado" });
            if (string.Equals(unidadBase, unidad, StringComparison.CurrentCultureIgnoreCase))
                return BadRequest(new { mensaje = "no_manufacturado" });

            if (req.Quitar)
                await RecetarioDatos.QuitarEquivalenciaAsync(cn, id, unidad);
            else
                await RecetarioDatos.ConfirmarEquivalenciaAsync(cn, id, unidad, Math.Round(req.Factor, 6, MidpointRounding.AwayFromZero), Usuario);

            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            // The client gets only a generic message; details go to the log with the product id.
            _log.LogError(ex, "Error en equivalencia del productoId={ProductoId}", id);
            return StatusCode(500, new { mensaje = "Error al actualizar el Recetario." });
        }
    }
}
