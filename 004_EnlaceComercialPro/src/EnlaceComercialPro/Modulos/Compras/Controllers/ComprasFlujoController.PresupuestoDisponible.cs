/*
 * Reports how much of the current month's branch and plant budget ceilings is committed, with a
 * simulated extra amount added, and lists a supplier's purchases and receipts that can become
 * accounts payable. Each action creates its own SqlConnection from _connectionString and passes
 * the queries to ComprasFlujoRepository. Results are wrapped in an anonymous object with an ok
 * flag. Any exception is logged and answered with a 500 and ok set to false. The budget action
 * checks module permission first, then reads each scope's ceiling, name and committed amount in
 * turn on the same open connection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.RoleLogin;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    /// <summary>
    /// Consumo de los techos presupuestales de sucursal y planta en el mes
    /// actual, simulando un monto adicional.
    /// </summary>
    [HttpGet("presupuesto/disponible")]
    public async Task<IActionResult> DisponiblePresupuestoMes(
        [FromQuery] decimal monto = 0, [FromQuery] int idSucursal = 0, [FromQuery] int idPlanta = 0)
    {
        try
        {
            using SqlConnection con = new(_connectionString);
            await con.OpenAsync();

            // Without the budget module the action still answers success with an empty list, so
            // the response looks the same as when no ceiling applies.
            if (!await PermisosUsuario.UsuarioTieneModuloAsync(con, ModulosAutorizados.Sistema.MOD_COMPRAS_PRESUPUESTO))
                return Ok(new { ok = true, ejes = Array.Empty<object>() });

            // The month window is half-open: if now is 15 March, desde is 1 March and hasta is 1
            // April, so the query covers exactly that month.
            DateTime ahora = AppTime.Now();
            DateTime desde = new(ahora.Year, ahora.Month, 1);
            DateTime hasta = desde.AddMonths(1);
            // A negative simulated amount is clamped to zero, so the simulation can never lower
            // the committed figure.
            if (monto < 0) monto = 0;

            var salida = new List<object>();

            (string Tabla, int Id)[] ambitos =
            {
                (ClasificacionPresupuesto.TablaSucursal, idSucursal),
                (ClasificacionPresupuesto.TablaPlanta, idPlanta)
            };

            foreach ((string tabla, int id) in ambitos)
            {
                // Scopes left at the default id of 0 are skipped, so a call with no ids returns an
                // empty list.
                if (id <= 0) continue;
                decimal? techo = await ComprasFlujoRepository.ObtenerTechoVigenteAsync(
                    con, tabla, id, ahora.Year, ahora.Month);
                // Skipping a missing or non-positive ceiling also keeps the percentage divisions
                // below from dividing by zero.
                if (techo == null || techo <= 0) continue;

                string nombre = await ComprasFlujoRepository.ObtenerNombreTechoAsync(con, tabla, id);

                var fila = (await ComprasFlujoRepository.ObtenerPresupuestoMesAsync(
                        con, tabla, desde, hasta, id))
                    .FirstOrDefault();
                // Only the first row is used, and no row means nothing is committed yet.
                decimal comprometido = fila?.Comprometido ?? 0m;
                decimal nuevo = comprometido + monto;

                // Example: with a ceiling of 100000, committed 85000 and monto 6000, the result is
                // nuevo 91000, pctActual 85.0, pctNuevo 91.0, excede false and alerta true. Alerta
                // tests the unrounded percentage, so 89.96% shows pctNuevo 90.0 but no alert.
                salida.Add(new
                {
                    eje = tabla,
                    id,
                    nombre = nombre ?? "",
                    presupuesto = techo.Value,
                    comprometido,
                    nuevo,
                    pctActual = Math.Round(comprometido * 100m / techo.Value, 1),
                    pctNuevo = Math.Round(nuevo * 100m / techo.Value, 1),
                    excede = nuevo > techo.Value,
                    alerta = nuevo * 100m / techo.Value >= 90m,
                    mes = desde.ToString("MMMM yyyy", new System.Globalization.CultureInfo("es-MX"))
                });
            }

            return Ok(new { ok = true, ejes = salida });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error consultando disponible de techo en ComprasFlujoController");
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "No se pudo consultar el disponible" });
        }
    }

    /// <summary>
    /// Detalle de onmpras filtradas por provedor que pueden generar cxp
    /// </summary>
    [HttpGet("comprasPorProveedor/{rasonFiscal}/{proveedorId}")]
    public async Task<IActionResult> GetComprasPorProveedor(string q, long proveedorId)
    {
        try
        {
            using SqlConnection con = new(_connectionString);
            // The search text q and the supplier id are passed to the repository unchanged.
            var rows = await ComprasFlujoRepository.ObtenerComprasOrdenFacturacionAsync(con, q, proveedorId);
            return Ok(new { ok = true, items = rows });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error consultando ordenes de facturacion de compras en ComprasFlujoController");
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "No se pudo consultar las compras" });
        }
    }

    /// <summary>
    /// Detalle de recibos por provedor que pueden generar cxp
    /// </summary>
    [HttpGet("recibosPorProveedor/{rasonFiscal}/{proveedorId}")]
    public async Task<IActionResult> GetRecibosPorProveedor(long proveedorId, string q)
    {
        try
        {
            using SqlConnection con = new(_connectionString);
            // Here the repository takes the supplier id before q, the reverse of the purchases
            // query.
            var rows = await ComprasFlujoRepository.ObtenerRecibosOrdenFacturacionAsync(con, proveedorId, q);
            return Ok(new { ok = true, items = rows });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error consultando ordenes de facturacion de compras en ComprasFlujoController");
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "No se pudo consultar las compras" });
        }
    }
}
