/*
 * Serves two purchasing endpoints that share the controller's connection string, logger and query
 * helpers. The POST path reads a submission id, optional item ids and two flags from a JSON body.
 * Inside one SQL transaction it claims the submission, claims each pending line, writes that
 * line's cost and reference to the ERP supplier product, optionally records price metadata and
 * history, then recalculates the submission status and commits. Any failed claim rolls everything
 * back and answers 409. The GET path returns the header plus its lines, resolved against the same
 * ERP supplier. Both reject external purchasing roles and turn exceptions into a logged 500.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    /// <summary>Aplica al ERP los costos de las líneas de un envío de precios del proveedor.</summary>
    [HttpPost("precios-submit/aplicar")]
    public async Task<IActionResult> AplicarPreciosSubmit([FromBody] JsonElement body)
    {
        if (EsRolExternoCompras()) return Forbid();

        // A missing key, a non-integer value or a non-positive number all end up as 0 or less, so
        // the next check answers 400.
        var submitId = body.TryGetProperty("<clave-submit>", out var prop) && prop.TryGetInt64(out var valor) ? valor : 0L;
        if (submitId <= 0) return BadRequest(new { ok = false, error = "<mensaje-solicitud-invalida>" });

        var itemIds = LeerItemIds(body);
        var incluirReferencia = LeerBool(body, "<clave-opcion-1>");
        var conservarMoneda = LeerBool(body, "<clave-opcion-2>");

        try
        {
            using var cn = new SqlConnection(_connectionString);
            await cn.OpenAsync();

            var cabecera = await ObtenerCabeceraSubmitAsync(cn, submitId);
            if (cabecera == null || cabecera.SupplierEntityID <= 0)
                return NotFound(new { ok = false, error = "<mensaje-submit-no-encontrado>" });

            // ERP writes need the mapped ERP supplier id rather than the submission's entity id,
            // and a non-positive result means there is no mapping.
            var proveedorErpId = await ResolverProveedorErpIdAsync(cn, cabecera.SupplierEntityID);
            if (proveedorErpId <= 0)
                return NotFound(new { ok = false, error = "<mensaje-proveedor-no-encontrado>" });

            var esVia = string.Equals(cabecera.Via, "<via>", StringComparison.OrdinalIgnoreCase);
            var usuario = User?.Identity?.Name ?? "";

            // Every write below shares this transaction, so a conflict found partway through
            // leaves none of this request's changes applied.
            using var tx = cn.BeginTransaction();

            // The submission is claimed before its items are read. A false result is answered with
            // a conflict before any line is touched.
            if (!await TomarSubmitParaAplicarAsync(cn, tx, submitId))
            {
                tx.Rollback();
                return Conflict(new { ok = false, error = "<mensaje-conflicto-1>" });
            }

            var items = await ObtenerItemsPorAplicarAsync(cn, tx, submitId, itemIds);
            if (items.Count == 0)
            {
                tx.Rollback();
                return Conflict(new { ok = false, error = "<mensaje-conflicto-2>" });
            }

            var registrarMeta = await MetaPreciosDisponibleAsync(cn, tx);
            var aplicados = 0;

            foreach (var item in items)
            {
                // Any row count other than 1 rolls back every line already written in this
                // request.
                if (await MarcarItemAplicadoAsync(cn, tx, item.Id, submitId, usuario) != 1)
                {
                    tx.Rollback();
                    return Conflict(new { ok = false, error = "<mensaje-conflicto-3>" });
                }

                var costo = item.CostPriceNew;
                // Read before the update so the history row can carry the previous cost alongside
                // the new one.
                var costoAnterior = await ObtenerCostoActualAsync(cn, item.ProductID, proveedorErpId, tx);
                // Other channels always write the trimmed reference. The matching via writes it
                // only when the first option is set; for example, esVia true with the option false
                // writes "".
                var referencia = !esVia || incluirReferencia ? (item.RefSupplier ?? "").Trim() : "";
                await ActualizarCostoProveedorErpAsync(cn, tx, proveedorErpId, item.ProductID, costo, referencia);

                if (registrarMeta)
                {
                    var moneda = string.IsNullOrWhiteSpace(item.Moneda) ? "<moneda-base>" : item.Moneda.Trim().ToUpperInvariant();
                    // For the via channel, a non-base currency becomes null unless the second
                    // option keeps it. For example, "usd " becomes "USD" and then null.
                    if (esVia && !conservarMoneda && !string.Equals(moneda, "<moneda-base>", StringComparison.OrdinalIgnoreCase))
                        moneda = null;
                    await UpsertMetaYHistTxAsync(cn, tx, proveedorErpId, item.ProductID, costo, costoAnterior, item.Vig, item.Unidad, item.Minimo, moneda, "<via>", usuario);
                }

                aplicados++;
            }

            // Status is recalculated inside the transaction, so it reflects the lines just marked
            // before they are committed.
            await RecalcEstadoSubmitAsync(cn, submitId, usuario, tx);
            tx.Commit();
            return Ok(new { ok = true, aplicados });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "<mensaje-log-aplicar>");
            return StatusCode(500, new { ok = false, error = "<mensaje-error-aplicar>" });
        }
    }

    /// <summary>Cabecera y líneas de un envío de precios del proveedor.</summary>
    [HttpGet("precios-submit/{id:long}")]
    public async Task<IActionResult> ObtenerPreciosSubmit(long id)
    {
        if (EsRolExternoCompras()) return Forbid();

        try
        {
            using var cn = new SqlConnection(_connectionString);
            await cn.OpenAsync();

            dynamic cabecera = await ObtenerCabeceraSubmitDetalleAsync(cn, id);
            if (cabecera == null)
                return NotFound(new { ok = false, error = "<mensaje-submit-no-encontrado>" });

            // The header is dynamic, so SupplierEntityID is cast to long before the ERP supplier
            // lookup.
            long proveedorErpId = await ResolverProveedorErpIdAsync(cn, (long)cabecera.SupplierEntityID);
            List<object> items = await ListarItemsSubmitAsync(cn, id, proveedorErpId);
            return Ok(new { ok = true, cabecera = (object)cabecera, items });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "<mensaje-log-detalle>");
            return StatusCode(500, new { ok = false, error = "<mensaje-error-detalle>" });
        }
    }
}
