/*
 * Provides two endpoints on the product controller. The volume-tier preview checks the submitted
 * tiers for format before touching the database, simulates them against the product, writes an
 * audit entry comparing the simulation output with the submitted tiers, and returns only the tier
 * count. The product-id listing first resolves the user's reseller and depot scope, then runs a
 * filtered search inside it. Both endpoints use the shared connection string, log any exception
 * and answer 500.
 */
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController : ControllerBase
    {
        // =================================================================
        //  ESCALAS DE VOLUMEN - previsualizacion
        // =================================================================

        [HttpPost("{id:long}/escalas-volumen/preview")]
        public async Task<IActionResult> PreviewEscalasVolumen(
            long id,
            [FromBody] List<EscalaVolumenItem>? escalas)
        {
            // Validaciones de formato (sin depender de la BD) para que siempre respondan.
            if (escalas != null)
            {
                // A null body skips every check here and is later treated as an empty tier list.
                if (escalas.Count > ProductosSdkConstantes.MaximoEscalasPorProducto)
                    return BadRequest(new { ok = false,
                        error = $"Excede el máximo de {ProductosSdkConstantes.MaximoEscalasPorProducto} escalas por producto." });
                foreach (var e in escalas)
                {
                    // A null element is rejected here, before the mapping below dereferences it.
                    if (e == null || e.VolumeUntil <= 0 || e.Price <= 0m)
                        return BadRequest(new { ok = false, error = "Cada escala necesita volumen > 0 y precio > 0." });
                    if (e.Price > 999999999.99m)
                        return BadRequest(new { ok = false, error = "Precio de escala inválido: excede el máximo permitido." });
                    if (e.CostPerc < 0 || e.SalePricePercent < 0)
                        return BadRequest(new { ok = false, error = "Los porcentajes de la escala deben ser mayores o iguales a 0." });
                }
                // Volumes 10, 10, 50 give two distinct values against three items, so the request
                // is rejected.
                if (escalas.Select(e => e.VolumeUntil).Distinct().Count() != escalas.Count)
                    return BadRequest(new { ok = false, error = "Las escalas no pueden tener volúmenes hasta repetidos." });
            }
            try
            {
                var query = (escalas ?? new List<EscalaVolumenItem>()).Select(e =>
                    new EscalaVolumenValores(e.VolumeUntil, e.Price, e.CostPerc, e.SalePricePercent)).ToList();
                // A null result means the product was not found and produces a 404. An empty tier
                // list still goes through the simulation.
                var resultado = await ProductosControllerHelpers.SimularEscalasAsync(_connectionString, id, query);
                if (resultado == null)
                    return NotFound(new { ok = false, error = "Producto no encontrado" });
                // This text keeps the order in which the simulation returned its entries. The
                // submitted side below is sorted by VolumeUntil, so the two audit values may list
                // tiers in different orders.
                string previo = string.Join(", ", resultado.Select(p => p.Vu + "→" + p.Price));
                string nuevo = string.Join(", ", (escalas ?? new List<EscalaVolumenItem>())
                    .OrderBy(e => e.VolumeUntil).Select(e => $"{e.VolumeUntil}→{e.Price.ToString()}"));
                // The audit entry is written on every successful preview, even though nothing is
                // saved.
                await RegistrarBitacoraProductoAsync(ProductosSdkConstantes.AccionEscalasPreview, id, null,
                    new BitacoraProductoCambio(ProductosSdkConstantes.CampoEscalasPrecios, previo, nuevo));
                // Only the number of submitted tiers is returned, and a null body reports 0.
                return Ok(new { ok = true, mensaje = $"Previsualización calculada para escalas: {escalas?.Count ?? 0}" });
            }
            catch (Exception ex)
            {
                // The product id is logged under the Sku placeholder.
                _logger.LogError(ex, "Error al previsualizar escalas del producto {Sku}", id);
                return StatusCode(500, new { ok = false, error = "Error al calcular la previsualización" });
            }
        }

        // GET /api/productos-sdk/skus-disponibles-bodegas?q=...&categoria=...&tipo=producto|servicio&conStock=true
        //
        // Devuelve la lista de ids de producto (long) que coinciden con los filtros,
        // dentro del alcance de bodegas del usuario.
        [HttpGet("skus-disponibles-bodegas")]
        public async Task<IActionResult> ObtenerSkusDisponibles(
            [FromQuery] string? q,
            [FromQuery] string? categoria,
            [FromQuery] string? tipo,
            [FromQuery] bool conStock = true)
        {
            try
            {
                // The scope is resolved first, so the search only covers the user's reseller and
                // depots.
                var (scopeResellerId, depotIds) = await ScopeDepotsAsync();
                // The free-text type is normalized before filtering, and conStock defaults to true
                // when it is omitted.
                var ids = await ProductosControllerHelpers.BuscarSkusDisponiblesBodegasAsync(
                    _connectionString, q, categoria, TipoParaFiltro(tipo), conStock,
                    scopeResellerId, depotIds);
                return Ok(new { ok = true, ids });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en ObtenerSkusDisponibles");
                return StatusCode(500, new { ok = false, error = "Error al obtener SKUs disponibles" });
            }
        }

    }
}
