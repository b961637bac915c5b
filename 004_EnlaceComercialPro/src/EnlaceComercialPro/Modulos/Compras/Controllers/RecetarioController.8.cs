/*
 * Two read-only endpoints on a partial controller follow the same setup. Each opens a connection
 * from Db, checks the table with TablaAsync and returns SinTabla early if it is missing. Each then
 * loads an engine with CargarMotorAsync, whose Insumos and Precios dictionaries are keyed by
 * insumo ID. Resumen joins that engine with every recipe line to compute spend and share, then
 * filters and sorts in memory. Insumo adds per-item queries from RecetarioConsultas. Any exception
 * is logged and answered with a generic 500.
 */
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class RecetarioController : ControllerBase
{
    /// <summary>Catálogo de insumos activos con el gasto absorbido por cada uno, filtrable por texto y por origen/estado del precio.</summary>
    [HttpGet("resumen")]
    public async Task<IActionResult> Resumen([FromQuery] string? q, [FromQuery] string? filtro)
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // TablaAsync must run only after the connection is open, and a missing table stops the
            // request before the engine is loaded.
            if (!await TablaAsync(cn)) return SinTabla();

            var mot = await CargarMotorAsync(cn);
            var todos = (await RecetarioConsultas.LineasAsync(cn)).ToList();
            // Each insumo gets four values: nEq is its line count and gasto is its summed Gasto
            // rounded to 2 decimals. prod counts distinct ProductID values, including non-positive
            // ones, while tprod counts lines whose ProductID is above zero.
            var porInsumo = todos.GroupBy(l => l.InsumoID).ToDictionary(g => g.Key, g => (nEq: g.Count(), gasto: Math.Round(g.Sum(l => l.Gasto), 2), prod: g.Select(l => l.ProductID).Distinct().Count(), tprod: g.Count(l => l.ProductID > 0)));
            // The total adds the already rounded per-insumo figures, so pct is computed from
            // rounded values.
            var gastoTotal = porInsumo.Values.Sum(v => v.gasto);

            // After trimming, a null or empty text disables the filter; otherwise it matches name,
            // product name or category, ignoring case.
            var cq = q?.Trim();
            var items = mot.Insumos.Values
                .Where(i => i.Activo)
                .Select(i =>
                {
                    // An insumo with no lines gets the default tuple, so all four values are zero
                    // and it sorts after any insumo with positive spend.
                    _ = porInsumo.TryGetValue(i.InsumoID, out var det); int nEq = det.nEq; decimal gasto = det.gasto; int prod = det.prod; int tprod = det.tprod;
                    mot.Precios.TryGetValue(i.InsumoID, out var p);
                    // With no price, fuente is "estimado" and estado is "vencido". Operacion 2
                    // maps to "operacion", 1 to "anclado" and any other value to "factura".
                    // Example for pct: gasto 25 with a total of 200 gives 12.5; a total of zero
                    // divides by 1 instead.
                    return new
                    {
                        i.InsumoID, i.Nombre, i.Critico, i.ProductID, i.ProductoNombre, i.ProductoCategoria,
                        i.Costo, i.ActivoBarras,
                        precio = p?.Precio,
                        fuente = p is null ? "estimado" : (p.Operacion == 2 ? "operacion" : (p.Operacion == 1 ? "anclado" : "factura")),
                        estado = p is null ? "vencido" : p.Estado,
                        esAntecedente = p is not null && p.EsAntecedente,
                        sinPreparaciones = p?.SinPreparaciones == true,
                        nEq, gasto,
                        pct = Math.Round(100m * gasto / (gastoTotal > 0 ? gastoTotal : 1m), 2),
                        prod, tprod
                    };
                })
                .Where(t => string.IsNullOrEmpty(cq)
                        || (t.Nombre?.Contains(cq, StringComparison.OrdinalIgnoreCase) ?? false)
                        || (t.ProductoNombre?.Contains(cq, StringComparison.OrdinalIgnoreCase) ?? false)
                        || (t.ProductoCategoria?.Contains(cq, StringComparison.OrdinalIgnoreCase) ?? false))
                .Where(t => string.IsNullOrEmpty(filtro) || t.fuente == filtro || t.estado == filtro)
                // Gasto absorbido primero (mayor palanca), desempate alfabético.
                .OrderByDescending(t => t.gasto)
                .ThenBy(t => t.Nombre)
                .ToList();
            return Ok(new { items, gastoTotal = Math.Round(gastoTotal, 2) });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al cargar el resumen del recetario");
            return StatusCode(500, new { mensaje = "Error interno del servidor" });
        }
    }

    /// <summary>Detalle de un insumo: precio, cotizaciones, equivalencias, unidades sin equivalencia, usos y lista del producto vinculado.</summary>
    [HttpGet("insumo/{id:int}")]
    public async Task<IActionResult> Insumo(int id)
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            if (!await TablaAsync(cn)) return SinTabla();
            var mot = await CargarMotorAsync(cn);
            // Inactive insumos are still returned here, unlike in Resumen.
            if (!mot.Insumos.TryGetValue(id, out var ins)) return NotFound(new { mensaje = "Insumo no encontrado" });
            mot.Precios.TryGetValue(id, out var pc);
            var cotizaciones = await RecetarioConsultas.CotizacionesAsync(cn, id);
            var equivalencias = await RecetarioConsultas.EquivalenciasAsync(cn, id);
            var usos = await RecetarioConsultas.UsosAsync(cn, id);
            var unidades = await RecetarioConsultas.UnidadesCompradasAsync(cn, id);
            // Units are trimmed and deduplicated case-sensitively, then any equal to the insumo's
            // unit ignoring case is dropped. For example, "kg ", "kg", "Caja" with Unidad "KG"
            // gives only "Caja".
            var unidadesSinEquivalencia = unidades
                .Select(u => u.Trim())
                .Distinct()
                .Where(u => !string.Equals(u, ins.Unidad, StringComparison.OrdinalIgnoreCase))
                .ToList();
            // The product list stays empty when the insumo has no ProductID.
            IEnumerable<object> lista = Array.Empty<object>();
            if (ins.ProductID is { } prodId)
                lista = await RecetarioConsultas.ProductosListaAsync(cn, prodId);
            return Ok(new { insumo = ins, precio = pc, cotizaciones, equivalencias, unidadesSinEquivalencia, usos, lista });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al cargar el detalle del insumo {InsumoId}", id);
            return StatusCode(500, new { mensaje = "Error interno del servidor" });
        }
    }
}
