/*
 * Serves the recipe endpoints of the controller, each opening its own connection and checking the
 * recipe table before touching data. The list and detail endpoints load the pricing engine,
 * resolve every ingredient line through it and pass the resolved lines with the recipe yield to
 * RecetarioCalculo.Calcular for the unit cost. The toggle endpoint writes the active flag for the
 * current user and uses the affected row count to tell found from missing. Any exception becomes a
 * logged 500 with a generic message.
 */
using EnlaceComercialPro.Diagnostics;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

// Maestro de recetas: lista con costo calculado, detalle de una receta con
// sus líneas valoradas y activación/desactivación. Todas las lecturas van
// gateadas por TablaAsync: si la tabla de recetas no existe cada endpoint
// responde { ok:false, tablaPendiente:true }.
public partial class RecetarioController
{
    // ---------------------------------------------------- GET lista --------
    [HttpGet("recetas")]
    public async Task<IActionResult> Get([FromQuery] string? q, [FromQuery] string? categoria,
        [FromQuery] bool inactivas)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            // The connection must be open before the table check, and returning here keeps every
            // repository call from running against a missing table.
            if (!await TablaAsync(db)) return SinTabla();

            // El motor se carga POR LLAMADA sobre datos frescos.
            var mot = await CargarMotorAsync(db);
            // Materialised once because the recipes are enumerated twice, for the filtered items
            // and for the category list.
            var recetas = (await RecetarioRepo.RecetasAsync(db)).ToList();
            // A lookup yields an empty sequence for a recipe with no lines, so such a recipe gets
            // NIng 0 and an empty line list for the cost calculation instead of failing.
            var lin = (await RecetarioRepo.IngredientesAsync(db)).ToLookup(l => l.RecetaID);
            // Only the free-text term is normalised, and it is matched against code, name and
            // category normalised the same way. The categoria filter is an exact, unnormalised
            // comparison.
            var cq = Strings.NormalizarSinAcentos(q, Strings.LimCategoria);

            // Filtro en memoria; orden Categoria→Nombre.
            var items = recetas.Where(r => (inactivas || r.Activo)
                && (string.IsNullOrEmpty(cq) || Strings.NormalizarSinAcentos(r.Codigo).Contains(cq)
                             || Strings.NormalizarSinAcentos(r.Nombre).Contains(cq)
                             || Strings.NormalizarSinAcentos(r.Categoria ?? "").Contains(cq))
                && (string.IsNullOrEmpty(categoria) || r.Categoria == categoria))
                .Select(r =>
                {
                    // For a recipe with three lines, NIng is 3 and Calcular gets three resolved
                    // lines plus the recipe's Rendimiento. The analysed, breakdown and problem
                    // counts come from that result.
                    var enR = lin[r.Id].ToList();
                    var res = RecetarioCalculo.Calcular(
                        enR.Select(l => mot.Resolver(l)).ToList(), r.Rendimiento);
                    return new
                    {
                        r.Id, r.Codigo, r.Nombre, r.Categoria, r.RowVersion,
                        r.Origen, r.Activo, r.Rendimiento, Costo = res.CostoPorUnidad, NIng = enR.Count,
                        Analizados = res.LineasAnalizadas, Despieces = res.LineasDespiece, Problemas = res.LineasProblema
                    };
                })
                .OrderBy(r => r.Categoria).ThenBy(r => r.Nombre)
                .ToList();

            // Categorías distintas NO nulas de las recetas activas, independientes del filtro.
            var categorias = recetas.Where(r => r.Activo && r.Categoria != null)
                .Select(r => r.Categoria!).Distinct().OrderBy(x => x).ToList();

            // The categories ignore the text, category and inactive filters, so the client's
            // category choices stay stable whatever is searched.
            return Ok(new { items, categorias });
        }
        catch (Exception ex)
        {
            // The exception detail goes only to the log, and the client always gets the same
            // generic message.
            ApiSafeLog.Log(_log, ex, "Error al listar recetas.");
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error al conectar con el servidor." });
        }
    }

    // ------------------------------------------------ GET una receta -------
    // Encabezado + líneas valoradas por el motor + costo total de la receta.
    // 404 si la receta no existe.
    [HttpGet("recetas/{id:int}")]
    public async Task<IActionResult> GetReceta(int id)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();

            // The header is read first, so a missing recipe returns 404 without loading the
            // engine.
            var r = await RecetarioRepo.DatosRecetaAsync(db, id);
            if (r is null)
                return NotFound(new { mensaje = "Recipe not found." });
            var mot = await CargarMotorAsync(db);
            // Each raw line is paired with its resolved line, so the response keeps the ingredient
            // fields beside the cost fields in the order LineasAsync returned them.
            var lineas = (await RecetarioRepo.LineasAsync(db, id)).ToList()
                .Select(l => (Ing: l, Linea: mot.Resolver(l))).ToList();
            var costo = RecetarioCalculo.Calcular(lineas.Select(x => x.Linea).ToList(), r.Rendimiento);
            var ings = lineas.Select(x => new
            {
                x.Ing.IngredienteID, x.Ing.Codigo, x.Ing.Cantidad, x.Ing.Descripcion, x.Ing.Presentacion,
                x.Linea.Costo, x.Linea.Origen, x.Linea.AUnidad, x.Linea.KgPorUnidad, x.Linea.CostoAnalizado,
                x.Linea.Analizado, x.Linea.Despieces, x.Linea.Extractabilidad, x.Linea.CostoEnHoja,
                x.Linea.ExcedeCaducidad, x.Linea.Homologado
            }).ToList();
            // The whole calculation result is returned as costo, not just the unit cost.
            return Ok(new { receta = r, lineas = ings, costo });
        }
        catch (Exception ex)
        {
            ApiSafeLog.Log(_log, ex, "Error al cargar la receta {Id}.", id);
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error al conectar con el servidor." });
        }
    }

    // ----------------------------------------------- POST activar/desactivar --
    // 404 si no se actualizó ninguna fila.
    [HttpPost("recetas/{id:int}/activo")]
    public async Task<IActionResult> PostActivo(int id, [FromBody] ActivoReq? req)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();

            // A missing body or null Activo counts as false, so such a request deactivates the
            // recipe. Any non-zero row count is treated as success.
            var filas = await RecetarioRepo.AplicarActivoAsync(db, id, req?.Activo ?? false, Usuario);
            return filas != 0
                ? Ok(new { ok = true })
                : NotFound(new { mensaje = "Recipe not found." });
        }
        catch (Exception ex)
        {
            ApiSafeLog.Log(_log, ex, "Error al cambiar el estado de la receta {Id}.", id);
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error al conectar con el servidor." });
        }
    }
}
