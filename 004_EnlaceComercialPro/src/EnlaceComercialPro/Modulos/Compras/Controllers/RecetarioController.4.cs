/*
 * Builds a purchase requisition for one area from its recipes and saves it within one database
 * transaction. Ingredient quantities from every recipe row are scaled, converted through the
 * engine loaded by CargarMotorAsync and summed per ingredient. Supplier and stock lookups are then
 * made in batches for the linked products. The pass over the summed ingredients produces one line
 * each, with either a cost or a reason. The header, any earlier requisition and the lines are
 * written only after all lines are computed, so a failed lookup leaves nothing saved.
 */
using System.Data;
using System.Text.Json;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

// Generación de requisiciones de compra a partir de las recetas de un área.
[ApiController]
[Route("api/recetario")]
[Authorize(Policy = "Interno")]
[RequiresPermission("ComprasFlujo.Recetario")]
public partial class RecetarioController : ControllerBase
{
    // POST api/recetario/generar/{id}. Body: { "depotId": null, "descontarExistencia": true }.
    // Reglas por insumo (cantidad acumulada en unidad de precio, redondeada a 4 decimales):
    //   - Compra menor, sin producto, factor de compra no positivo o sin proveedor: la fila
    //     se registra con su motivo y no entra al total.
    //   - PRECIO = PrecioLista; sin lista y con criterio aritmético, la última compra.
    //   - BRUTA = cantidad ÷ FactorCompra.
    //   - EXISTENCIA del depósito (1 si no se indica); DescontarExistencia=false la deja vacía.
    //   - COSTOCOMPRA = CANTREQ × PRECIO, redondeado a 2 decimales; se suma al total.
    [RequiresPermission("ComprasFlujo.Recetario.Generar")]
    [HttpPost("generar/{id:int}")]
    public async Task<IActionResult> Generar(int id, [FromBody] GenerarReq? req)
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            if (!await TablaMenusAsync(cn)) return SinTabla();
            var menu = await RecetarioBD.ObtenerMenuAsync(cn, id);
            if (menu == null) return NotFound(new { mensaje = "El área ya no existe." });
            // A missing, zero or negative DepotId is treated as no depot. The existence check only
            // runs for a positive id.
            var depotId = req?.DepotId is > 0 ? req.DepotId : null;
            if (depotId != null && !await RecetarioBD.DepotExisteAsync(cn, depotId))
                return BadRequest(new { mensaje = "El depósito seleccionado no existe." });
            var detalles = (await RecetarioBD.ObtenerMenusDetAsync(cn, id)).ToList();
            if (detalles.Count == 0)
                return BadRequest(new { mensaje = "El área no tiene recetas configuradas." });
            var mot = await CargarMotorAsync(cn);
            var recetasMenus = detalles.Select(d => d.RecetaID).Distinct().ToList();
            var portionsPerReceta = await RecetarioBD.ObtenerPortionsMenuAsync(cn, recetasMenus);
            var agregado = (await RecetarioBD.ObtenerInsumosAgregadosAsync(cn, recetasMenus))
                .ToLookup(x => x.RecetaID);
            // Keyed by ingredient id. Bruta stays null until at least one converted quantity is
            // added. The two counters record how many recipe rows had a zero quantity or a failed
            // conversion.
            var acum = new Dictionary<int, (decimal? Bruta, int SinConversion, int SinCantidad)>();
            foreach (var d in detalles)
            {
                foreach (var x in agregado[d.RecetaID])
                {
                    // A missing key leaves cur as the default tuple (null, 0, 0), so the first row
                    // for an ingredient starts from empty.
                    acum.TryGetValue(x.InsumoID, out var cur);
                    // Zero quantities are counted but not converted, so they cannot turn Bruta
                    // from null into 0.
                    if (x.Cantidad == 0m) { acum[x.InsumoID] = (cur.Bruta, cur.SinConversion, cur.SinCantidad + 1); continue; }
                    // The quantity is scaled from the menu's portions against the recipe's own
                    // portion count, with 1 used when the recipe has none. A null result means the
                    // engine could not reach the price unit.
                    var enUp = mot.EnUnidadPrecio(
                        x.InsumoID,
                        RecetarioCalculo.PorPorcion(x.Cantidad, d.Porciones,
                            portionsPerReceta.TryGetValue(d.RecetaID, out var po) ? po : 1),
                        x.Unidad);
                    // Rows sum across recipes and repeated menu rows, for example 2.5 and 1.25
                    // give 3.75. A failed conversion adds nothing but still counts, so the
                    // ingredient keeps whatever the other rows contributed.
                    acum[x.InsumoID] = enUp == null
                        ? (cur.Bruta, cur.SinConversion + 1, cur.SinCantidad)
                        : ((cur.Bruta ?? 0m) + enUp.Value, cur.SinConversion, cur.SinCantidad);
                }
            }
            // Proveedor y precio: una consulta para todos los productos.
            var idsCC = acum.Keys.Where(k => mot.Insumos.TryGetValue(k, out var ie) && ie.ProductID != null)
                .Select(k => mot.Insumos[k].ProductID!.Value).Distinct().ToList();
            var provPorProducto = await RecetarioBD.ObtenerProveedorInsumoAsync(cn, idsCC);
            var descontar = req?.DescontarExistencia ?? true;
            // With no depot chosen, stock is read from depot 1. When stock is not discounted, the
            // lookup is skipped and the map stays empty.
            var existenciaPorProducto = descontar
                ? await RecetarioBD.ObtenerExistenciaCompraAsync(cn, depotId ?? 1, idsCC)
                : new Dictionary<int, decimal>();
            const string motivoExcedente = "existencia suficiente (cantidad requerida negativa)";
            var lineas = new List<ReqLin>();
            decimal totalSum = 0m;
            // Lines are ordered by ingredient name. Ids missing from the engine sort under an
            // empty name and are then skipped on the next line.
            foreach (var (insumoId, (bruta, _, _)) in acum.OrderBy(a => mot.Insumos.TryGetValue(a.Key, out var ie) ? ie.Nombre : ""))
            {
                if (!mot.Insumos.TryGetValue(insumoId, out var ins)) continue;
                mot.Precios.TryGetValue(insumoId, out var infoPrecio);
                // Rounding to 4 decimals happens once on the summed total, not on each recipe row.
                decimal? cant = bruta.HasValue ? Math.Round(bruta.Value, 4) : null;
                string? motivo = null;
                decimal? cantReq = null, brutaCompra = null, exist = null, precio = null, iva = null, costo = null;
                int? provId = null; string? provNom = null, criterio = null;
                // The checks run in this order and the first match sets the reason. Only an
                // ingredient that passes all of them gets a supplier, price and cost.
                if (cant == null) motivo = "sin cantidad";
                else if (ins.CompraMenor) motivo = "compra menor (se omite)";
                else if (ins.ProductID == null) motivo = "sin registro – edite y configure";
                else if (ins.FactorCompra is not (> 0m))
                    motivo = "sin registro (factor de compra inválido) – edite y configure";
                else if (!provPorProducto.TryGetValue(ins.ProductID.Value, out var prov) || prov.ProveedorID == null)
                    motivo = "sin registro – edite y configure";
                else
                {
                    provId = prov.ProveedorID; provNom = prov.Proveedor; criterio = prov.Criterio;
                    iva = prov.TasaIva;
                    precio = prov.PrecioLista
                             ?? (string.Equals(prov.Criterio, "ARITMETICO",
                                     StringComparison.OrdinalIgnoreCase)
                                ? prov.UltimaCompra : null);
                    if (precio is not (> 0m)) motivo = "sin precio (proveedor sin lista)";
                    else
                    {
                        var factorCompra = ins.FactorCompra.Value;
                        // For example, 12 price units with a purchase factor of 4 give 3 purchase
                        // units.
                        brutaCompra = cant.Value / factorCompra;
                        // Only positive stock counts. Zero or negative stock becomes 0 when
                        // discounting, and null when not discounting, so the line shows no stock.
                        exist = existenciaPorProducto.TryGetValue(ins.ProductID.Value, out var exAlm) && exAlm > 0m
                            ? exAlm
                            : descontar ? 0m : (decimal?)null;
                        cantReq = RecetarioCalculo.CantidadRequerida(cant.Value, factorCompra, exist ?? 0m);
                        // A negative requirement gets the surplus reason and zero cost, and it is
                        // kept out of the total.
                        if (cantReq < 0m) { motivo = motivoExcedente; costo = 0m; }
                        else
                        {
                            costo = Math.Round(cantReq.Value * precio.Value, 2);
                            totalSum += costo.Value;
                        }
                    }
                }
                // Only surplus lines get this reference cost, from the engine's ingredient price.
                // It replaces the zero cost on the line but is never added to totalSum.
                if (motivo != null && motivo == motivoExcedente && cant != null && infoPrecio?.Precio != null)
                {
                    // Sin requerimiento: costo de referencia con el precio del insumo.
                    costo = Math.Round(cant.Value * infoPrecio.Precio.Value, 2);
                }
                // Lines with a reason are saved too, so they can be shown with their reason. Their
                // ReqId is set only when inserted.
                lineas.Add(new ReqLin
                {
                    Iid = insumoId, Nombre = ins.Nombre, Up = ins.UnidadPrecio,
                    Cant = cant, Pid = ins.ProductID, ProvId = provId, ProvNom = provNom,
                    Criterio = criterio, Cc = cantReq, Bruta = brutaCompra,
                    Exist = exist, Precio = precio, Iva = iva, Costo = costo, Motivo = motivo,
                });
            }
            // Every return before Commit disposes the transaction without committing, which rolls
            // back any header already inserted.
            using var tx = cn.BeginTransaction();
            // A negative result is reported as a missing requisitioner and nothing is saved.
            if (await RecetarioBD.InsertarReqEncAsync(cn, tx, id) < 0)
                return Conflict(new { mensaje = "El área no tiene un requisidor configurado." });
            var (previaId, previaEstado) = await RecetarioBD.ObtenerReqAbiertaAsync(cn, tx, id);
            // A pending requisition for the area blocks generation. An earlier one in any other
            // state is discarded so the new one replaces it.
            if (previaId > 0 && previaEstado == "Pendiente")
                return Conflict(new
                {
                    mensaje = "Ya existe la requisición " + previaId.ToString() + " (" + previaEstado.ToLowerInvariant() + ") para esta área.",
                    requisicionId = previaId,
                });
            if (previaId > 0)
                await RecetarioBD.DescartarReqAsync(cn, tx, previaId);
            var rid = await RecetarioBD.CrearReqFolioAsync(
                cn, tx, id, menu.IdPlanta, depotId, Math.Round(totalSum, 2), Usuario, descontar);
            // Each line is copied through the record's with-expression to carry the new id; the
            // lines list keeps ReqId unset.
            await RecetarioBD.InsertarLineasReqAsync(cn, tx, lineas.Select(l => l with { ReqId = rid }).ToList());
            tx.Commit();
            // The lines count includes lines saved with a reason. The two counters add up recipe
            // rows across all ingredients, not distinct ingredients.
            return Ok(new
            {
                ok = true,
                requisicionId = rid,
                lineas = lineas.Count,
                costoEstimado = Math.Round(totalSum, 2),
                sinCantidad = acum.Values.Sum(v => v.SinCantidad),
                sinConversion = acum.Values.Sum(v => v.SinConversion),
            });
        }
        catch (Exception e)
        {
            // Any failure, including one inside the transaction before commit, ends here. The
            // error is logged with the area id and a generic 500 message is returned.
            _log.LogError(e, "Recetario: error generando requisición de compra del área {Id}", id);
            return StatusCode(500, new { mensaje = "No se pudo generar la requisición de compra." });
        }
    }
}
