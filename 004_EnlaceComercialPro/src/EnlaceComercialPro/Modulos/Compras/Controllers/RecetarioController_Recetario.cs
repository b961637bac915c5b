/*
 * Two read-only endpoints share the same start: open a connection from Db(), check the table with
 * TablaAsync and answer with SinTabla() when it fails. Estado loads the engine and all recipe
 * lines, costs each recipe's lines, and builds coverage counts from the active ingredients.
 * Sugerir takes a list of ingredient ids, loads those ingredients, and for each one returns a
 * suggestion plus up to five other products found by name.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using EnlaceComercialPro.Services.Productos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class RecetarioController
{
    [HttpGet("estado")]
    public async Task<IActionResult> Estado()
    {
        try
        {
            await using var cn = Db();
            await cn.OpenAsync();
            if (!await TablaAsync(cn)) return SinTabla();
            var mot = await CargarMotorAsync(cn);
            // Materialized because the lines are read several times below: grouped, projected to
            // ids and counted.
            var lin = (await CrearCargaLineasAsync(cn)).ToList();
            var recetas = await ContarRecetasAsync(cn);

            // Only recipes that have lines form a group, so recipes without lines never appear in
            // costos and recetasCompletas can be lower than recetas.
            var costos = lin.GroupBy(l => l.RecetaID)
                .Select(g => RecetarioLecturaServicio.Calcular(g, mot)).ToList();

            var insActivos = mot.Insumos.Values.Where(i => i.Activo).ToList();
            // Set of ingredient ids used by any line, so the membership checks in the counts below
            // stay cheap.
            var enUso = lin.Select(l => l.InsumoID).ToHashSet();

            // A recipe counts as complete only when every costed line has an Importe.
            // pesosEstimados counts the Equiv entries whose Item2 flag is true, across all inner
            // dictionaries.
            return Ok(new
            {
                recetas,
                recetasCompletas = costos.Count(c => c.All(l => l.Importe.HasValue)),
                insumos = insActivos.Count,
                insumosUsados = insActivos.Count(i => enUso.Contains(i.InsumoID)),
                ligados = insActivos.Count(i => i.ProductID.HasValue),
                compraMenor = insActivos.Count(i => i.CompraMenor),
                conPrecio = insActivos.Count(i => RecetarioLecturaServicio.TienePrecio(i, mot)),
                porRevisar = insActivos.Count(i => RecetarioLecturaServicio.NoVigente(i) && enUso.Contains(i.InsumoID)),
                pesosEstimados = mot.Equiv.Values.Sum(d => d.Values.Count(v => v.Item2)),
                renglones = lin.Count,
                renglonesSinCosto = costos.Sum(c => c.Count(l => !l.Importe.HasValue))
            });
        }
        catch (Exception ex) { _log.LogError(ex, "[Recetario:{V}] Estado"); return StatusCode(500, new { mensaje = "unavailable" }); }
    }

    // Sólo lectura: top-5 candidatos por insumo. No escribe.
    [HttpPost("sugerir-comparar")]
    public async Task<IActionResult> Sugerir([FromBody] SugerirReq req)
    {
        // A null body or null Ids gives an empty list. For example, [3,3,0,-1,7] becomes [3,7]. At
        // most 60 ids are kept.
        var ids = (req?.Ids ?? []).Where(i => i > 0).Distinct().Take(60).ToList();
        if (ids.Count == 0) return Ok(new { items = System.Array.Empty<object>() });
        try
        {
            await using var cn = Db();
            await cn.OpenAsync();
            if (!await TablaAsync(cn)) return SinTabla();

            var datos = await NRelRecetario.ObtenerInsumosPorIdAsync(cn, ids);
            var salida = new List<object>();
            foreach (var d in datos)
            {
                // Runs one candidate query per ingredient, inside the loop.
                var candidatos = await NRelProductos.ObtenerCandidatosPorNombreAsync(cn, d.Insumo, limite: NRelRecetario.TopMatchesPatron);

                var sug = ProductoSugerenciaServicio.EvaluarSugerencia(d.Insumo, null, candidatos, null, null, NRelRecetario.TopMatchesPatron);
                var palabras = NRelRecetario.TokensSignificativos(d.Insumo);
                // Scores each candidate's normalized name against the ingredient's significant
                // tokens and drops scores below PUNTAJE_MIN_TOPMATCH. It keeps the five highest,
                // and ties stay in candidate order.
                var tokTop = candidatos.Select(c => new { c, s = ProductoSugerenciaServicio.PuntuarSimilitud(palabras, ProductoSugerenciaServicio.NormalizarNombreBusqueda(c.Nombre)) })
                                       .Where(x => x.s >= PUNTAJE_MIN_TOPMATCH).OrderByDescending(x => x.s).Take(5)
                                       .Select(x => new { productoId = x.c.ProductID, clave = x.c.Clave, nombre = x.c.Nombre })
                                       .ToList();
                salida.Add(new { insumoId = d.InsumoID, sugerencia = sug, otros = tokTop });
            }
            return Ok(new { items = salida });
        }
        catch (Exception ex) { _log.LogError(ex, "[Recetario:{V}] Sugerir"); return StatusCode(500, new { mensaje = "unavailable" }); }
    }
}
