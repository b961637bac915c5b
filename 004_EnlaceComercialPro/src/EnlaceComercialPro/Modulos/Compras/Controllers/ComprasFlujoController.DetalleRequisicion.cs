/*
 * Builds the read-only view of one requisition: it loads the header, lines and plant budget over a
 * single SQL connection, then works out from them the purchase orders each supplier would get, the
 * lines left out, and which actions are allowed. The budget check and the authorization block use
 * the same pending total that the response reports. Any exception thrown on the way is logged and
 * turned into a generic 500 response.
 */
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Seguridad;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// Lee el estado de la requisición (detalle) y su vista previa: qué órdenes
/// de compra se generarían y qué líneas quedan fuera.
/// </summary>
public partial class ComprasFlujoController : ControllerBase
{
    /// <summary>Detalle de la requisición + líneas + vista previa de las órdenes de compra por proveedor.</summary>

    [HttpGet("{id:int}")]
    public async Task<IActionResult> Detalle(int id)
    {
        try
        {
            // All the helpers below share this one connection, and it is disposed when the method
            // returns.
            using var cn = new SqlConnection(_connectionString);
            await cn.OpenAsync();
            // The table check runs before any requisition query, so a missing table gets its own
            // response instead of a SQL error.
            if (!await TablaReqAsync(cn)) return SinTablaReq();
            var req = await ObtenerRequisicionAsync(cn, id);
            if (req == null) return NotFound(new { mensaje = "Requisición no encontrada" });
            var lineas = await ObtenerLineasAsync(cn, id);
            var presup = await PresupuestoPlantaAsync(cn, req.IdPlanta);
            var porGenerar = lineas.Where(PorGenerar);
            // Lines with a null estimated cost count as 0.
            var totalPendiente = porGenerar.Sum(l => l.CostoEstimado ?? 0);
            // The tuple holds the budget in Item1 and the amount already committed in Item2.
            // Exceeding is only flagged while the requisition is still in the approving state.
            var excedePresupuesto = presup is { } p
                && req.Estado == Politicas.Aprobando
                && p.Item2 + totalPendiente > p.Item1;
            var esMando = EsMandoCompras();
            var encargado = await EsEncargadoPlantaAsync(cn, req.IdPlanta);
            // A reason from the lines wins over the budget reason, and the budget reason wins over
            // the role check. A null result means authorizing is allowed.
            var bloqueo = req.Estado == Politicas.Aprobando
                ? MotivoBloqueoLineas(lineas)
                          ?? (excedePresupuesto && !esMando ? "Excede presupuesto de planta; ligar a Compras"
                              : !esMando && !encargado ? "Excede presupuesto de planta; ligar a Compras o el encargado de planta"
                              : null)
                : null;
            // Lines are grouped by supplier id and name together. A null tax rate counts as 0, so
            // two lines of 100 and 50 at 0.16 give a subtotal of 150 and tax of 24.
            var ordenes = lineas
                .Where(Convertible)
                .GroupBy(l => (l.ProveedorID, l.Proveedor))
                .Select(g => new
                {
                    proveedorId = g.Key.ProveedorID,
                    proveedor = g.Key.Proveedor,
                    renglones = g.Count(),
                    subtotal = Math.Round(g.Sum(l => l.CostoEstimado ?? 0), 2),
                    iva = Math.Round(g.Sum(l => (l.CostoEstimado ?? 0) * (l.TasaIva ?? 0m)), 2),
                    ocs = g.Where(l => l.OcDocumentId != null && !l.OcBorrada)
                     .Select(l => new { id = l.OcDocumentId, folio = l.OcFolio })
                     .Distinct().ToList(),
                    lineas = g.ToList()
                })
                .OrderBy(g => g.proveedor)
                .ToList();
            var real = await RealAsync(cn, lineas);
            // These are exactly the lines the grouping above skipped.
            var pendientes = lineas.Where(l => !Convertible(l)).ToList();
            return Ok(new
            {
                real,
                costoTeorico = req.CostoTeorico,
                descontoExistencia = req.DescontoExistencia,
                ocsCanceladas = lineas.Any(l => l.OcBorrada),
                requisicion = new
                {
                    req.RequisicionID,
                    req.MenuID,
                    req.Menu,
                    req.IdPlanta,
                    req.Planta,
                    req.DepotID,
                    req.Almacen,
                    req.Estado,
                    req.CostoEstimado,
                    req.CreadaPor,
                    creadaEn = req.CreadaEn.ToString("yyyy-MM-dd HH:mm"),
                    req.AutorizadaPor,
                    autorizadaEn = req.AutorizadaEn?.ToString("yyyy-MM-dd HH:mm"),
                    req.AutorizoComo,
                    req.ConvertidaPor,
                    convertidaEn = req.ConvertidaEn?.ToString("yyyy-MM-dd HH:mm")
                },
                grupos = ordenes,
                fuera = pendientes,
                totalFuera = Math.Round(pendientes.Sum(l => l.CostoEstimado ?? 0), 2),
                presupuesto = presup is { } h
                    ? new
                    {
                        presupuesto = h.Item1,
                        comprometido = h.Item2,
                        nuevo = h.Item2 + totalPendiente,
                        pct = Math.Round((h.Item2 + totalPendiente) * 100m / h.Item1, 1),
                        excede = excedePresupuesto
                    }
                    : null,
                puedeEditar = req.Estado == Politicas.Aprobando,
                puedeAutorizar = bloqueo == null && req.Estado == Politicas.Aprobando,
                motivoNoAutorizar = bloqueo,
                puedeConvertir = (req.Estado == Politicas.Aparta || req.Estado == Politicas.PresupInsuf)
                    && lineas.Any(PorGenerar),
                puedeCancelar = (req.Estado == Politicas.Aprobando
                    || (req.Estado == Politicas.Aparta || req.Estado == Politicas.PresupInsuf)
                        && (esMando || encargado))
                    && lineas.All(l => l.OcDocumentId == null || l.OcBorrada)
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al consultar el flujo de la requisición {Id}", id);
            return StatusCode(500, new { mensaje = "No se pudo consultar el flujo de la requisición." });
        }
    }
}
