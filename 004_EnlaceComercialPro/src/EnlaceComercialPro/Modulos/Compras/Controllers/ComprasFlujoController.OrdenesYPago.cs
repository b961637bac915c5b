/*
 * Serves a paged, filtered purchase-order listing with summary figures, and a supplier-payment
 * registration that writes audit entries. The listing validates the status and dates, clamps
 * paging, then passes a new connection to ListarOrdenesAsync, which returns the page, the filtered
 * total and the KPI figures. The payment endpoint runs PagoProveedorCore with a trace object that
 * the call fills in. It then reads the outcome from the result and audits based on what the trace
 * recorded.
 */
using System.Globalization;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    /// <summary>
    /// Listado paginado de órdenes de compra con filtros y KPIs del conjunto filtrado.
    /// </summary>
    [HttpGet("ordenes")]
    public async Task<IActionResult> Ordenes(
        string? estatus,
        string? desde,
        string? hasta,
        int page,
        int size,
        bool soloPendientes,
        string? search,
        int idPlanta,
        long proveedorId)
    {
        try
        {
            // A null or blank status means no status filter; otherwise it is trimmed and
            // upper-cased before the _estatusOc check, so "pendiente " and "PENDIENTE" are treated
            // alike.
            var estatusFiltro = (estatus ?? "").Trim().ToUpperInvariant();
            if (estatusFiltro.Length > 0 && !_estatusOc.Contains(estatusFiltro))
                return BadRequest(new { ok = false, error = "" });

            DateTime? fechaDesde = null;
            DateTime? fechaHasta = null;
            if (!string.IsNullOrWhiteSpace(desde))
            {
                if (!DateTime.TryParseExact(desde.Trim(), "", CultureInfo.InvariantCulture, DateTimeStyles.None, out var d))
                    return BadRequest(new { ok = false, error = "" });
                // Only the date part is kept, so any time of day is dropped from the bound.
                fechaDesde = d.Date;
            }
            if (!string.IsNullOrWhiteSpace(hasta))
            {
                if (!DateTime.TryParseExact(hasta.Trim(), "", CultureInfo.InvariantCulture, DateTimeStyles.None, out var h))
                    return BadRequest(new { ok = false, error = "" });
                fechaHasta = h.Date;
            }

            // Page is forced into 1..10000 and size into 1..200; for example, page 3 with size 500
            // gives pageSize 200 and offset 400.
            if (page < 1) page = 1;
            if (page > 10000) page = 10000;

            // The connection is disposed when the method returns, including on the error path.
            using var cn = new SqlConnection(_connectionString);
            var pageSize = Math.Clamp(size, 1, 200);
            var offset = (page - 1) * pageSize;

            var (items, total, kpi) = await ListarOrdenesAsync(
                cn, soloPendientes, search, idPlanta, fechaDesde, fechaHasta, proveedorId,
                estatusFiltro, offset, pageSize, SaldoRealSql(""));

            var kpis = new
            {
                total = kpi.Total,
                pendientes = kpi.Pendientes,
                parciales = kpi.Parciales,
                recibidas = kpi.Recibidas,
                facturadas = kpi.Facturadas,
                pagadas = kpi.Pagadas,
                sinFacturar = kpi.SinFacturar,
                porPagarMonto = kpi.PorPagarMonto,
                montoTotal = kpi.MontoTotal
            };
            return Ok(new { ok = true, total, page, size = pageSize, items, kpis });
        }
        catch (Exception ex)
        {
            // Any failure, including query errors, is logged and answered with a 500 and ok=false.
            _logger.LogError(ex, "");
            return StatusCode(500, new { ok = false, error = "" });
        }
    }

    /// <summary>
    /// Registra un pago a proveedor y deja una entrada de bitácora por cada
    /// factura a la que se aplicó (o una sola si no hubo aplicaciones).
    /// </summary>
    [HttpPost("pago-proveedor")]
    public async Task<IActionResult> PagoProveedor([FromBody] JsonElement body)
    {
        var traza = new PagoProveedorTraza();
        var resultado = await PagoProveedorCore(body, traza);
        var (ok, error, _) = InfoResultado(resultado);

        // With no invoice applications recorded, which includes a failure before any were applied,
        // one entry is written with no order, invoice or amount.
        if (traza.MontosPorFactura.Count == 0)
        {
            await RegistrarBitacoraAsync("", 0, 0, null, ok, ok ? null : error);
            return resultado;
        }

        foreach (var aplicacion in traza.MontosPorFactura)
        {
            // Each invoice key is mapped to its purchase order so the entry links both.
            var idOrdenCompra = await ResolverOcAsync(aplicacion.Key);
            // On success the detail is the payment id, plus the reference when present; on failure
            // it is the error from the result.
            var detalle = ok
                ? $"{traza.IdPago}" + (traza.Referencia != null ? "" + traza.Referencia : "")
                : error;
            await RegistrarBitacoraAsync("", idOrdenCompra, aplicacion.Key, aplicacion.Value, ok, detalle);
        }

        // The core result is returned unchanged, whatever the audit writes did.
        return resultado;
    }
}
