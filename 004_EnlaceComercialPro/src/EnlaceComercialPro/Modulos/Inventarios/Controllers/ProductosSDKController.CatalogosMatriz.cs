/*
 * Exposes read endpoints for catalogue lookups and a product's stock, plus one write endpoint that
 * changes a product's matrix configuration. The read actions forward to query helpers and turn any
 * exception into a 500 with a fixed error code. The write action first loads the product's current
 * state, then validates the request against the criteria that exist, the depot usage and the
 * product's components and children. Only then does it write. It builds the audit entries from the
 * same normalized values it stored.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

public partial class ProductosSDKController : ControllerBase
{
    [HttpGet("clases")]
    public async Task<IActionResult> ObtenerClases()
    {
        try
        {
            // The integer argument picks which dataset the shared query helper returns. The
            // departments action uses the same helper with a different value.
            var rows = await ConsultarDatosSDKAsync(_connectionString, 2);
            return Ok(rows);
        }
        catch (Exception ex)
        {
            // The logging task is discarded rather than awaited, so the 500 response does not wait
            // for the error record to be written.
            _ = RegistrarErrorAccesoAsync(HttpContext, ex, "productos_sdk_clases", "productos_sdk", 0);
            return StatusCode(500, new { error = "DB_ERROR" });
        }
    }

    [HttpGet("departamentos")]
    public async Task<IActionResult> ObtenerDepartamentos()
    {
        try
        {
            var rows = await ConsultarDatosSDKAsync(_connectionString, 3);
            return Ok(rows);
        }
        catch (Exception ex)
        {
            _ = RegistrarErrorAccesoAsync(HttpContext, ex, "productos_sdk_departamentos", "productos_sdk", 0);
            return StatusCode(500, new { error = "DB_ERROR" });
        }
    }

    [HttpGet("almacenes-hijos")]
    public async Task<IActionResult> ObtenerAlmacenesHijos()
    {
        try
        {
            var rows = await ConsultarAlmacenesHijosAsync(_connectionString);
            return Ok(rows);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "No se pudieron consultar los almacenes hijos del SDK.");
            return StatusCode(500, new { error = "DB_ERROR" });
        }
    }

    [HttpGet("{id}")]
    public async Task<IActionResult> ObtenerProductoPorId(long id)
    {
        try
        {
            // The depot and the scoped depot list are passed unchanged to the stock query. The
            // endpoint does not filter the rows itself.
            var (depot, scopedDepots) = await ScopeDepotsAsync();
            var (header, existencias) = await ConsultarExistenciasProductoAsync(_connectionString, id, depot, scopedDepots);
            // A null header is the only not-found signal. An existing product with no stock rows
            // still returns 200 with an empty or partial list.
            if (header == null)
            {
                return NotFound(new { ok = false, error = "product_not_found" });
            }

            return Ok(new { ok = true, header, existencias });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "No se pudo consultar el producto SDK {Id}.", id);
            return StatusCode(500, new { ok = false, error = "DB_ERROR" });
        }
    }

    [HttpPost("{id}/matrix-config")]
    public async Task<IActionResult> ActualizarMatrixConfig(long id, [FromBody] MatrixConfigReq? req)
    {
        if (req is null)
        {
            return BadRequest(new { ok = false, error = "payload_required" });
        }

        try
        {
            var before = await ConsultarProductoPorIdAsync(_connectionString, id);
            // ReferenceEquals checks for null without going through any equality operator the type
            // may overload.
            if (ReferenceEquals(before, null))
            {
                return NotFound(new { ok = false, error = "product_not_found" });
            }

            // The depot count is read before branching because both the enable and the disable
            // paths refuse changes while it is positive.
            var depotCount = await ConsultarDepositosAlcanceAsync(_connectionString, id);
            if (req.ProductIsMatrix)
            {
                if (req.MatrixCriteria1 <= 0)
                {
                    return BadRequest(new { ok = false, error = "matrix_criteria1_required" });
                }

                // Criterion 2 may be 0, meaning no second criterion, but may not repeat criterion
                // 1. Because of this, the ids sent to the count query are always distinct.
                if (req.MatrixCriteria2 < 0 || req.MatrixCriteria2 == req.MatrixCriteria1)
                {
                    return BadRequest(new { ok = false, error = "matrix_criteria2_invalid" });
                }

                // Zero ids are dropped, so the expected count matches the criteria actually used.
                // For example, 4 and 0 give [4] and need a count of 1, while 4 and 7 give [4, 7]
                // and need a count of 2.
                var criteriaIds = new[] { req.MatrixCriteria1, req.MatrixCriteria2 }
                    .Where(static c => c > 0)
                    .ToArray();

                var existing = await ContarCriteriosMatrizAsync(_connectionString, criteriaIds);
                if (existing != criteriaIds.Length)
                {
                    return BadRequest(new { ok = false, error = "matrix_criteria_not_found" });
                }

                // When depots are in use, the request may still resend the current criteria
                // unchanged. Any different pair is rejected.
                if (depotCount > 0 &&
                    (before.MatrixCriteria1 != req.MatrixCriteria1 || before.MatrixCriteria2 != req.MatrixCriteria2))
                {
                    return Conflict(new { ok = false, error = $"matrix_config_in_use ({depotCount} depositos)" });
                }

                // These checks run only when a non-matrix product is being made a matrix. A
                // product that is already a matrix skips them.
                if (!before.ProductIsMatrix)
                {
                    var componentCount = await ConsultarMatrixComponentCountAsync(_connectionString, id);
                    if (componentCount < 1)
                    {
                        return BadRequest(new { ok = false, error = "matrix_components_required" });
                    }

                    if (await ConsultarTieneHijosAsync(_connectionString, id))
                    {
                        return Conflict(new { ok = false, error = "master_product_has_matrix_children" });
                    }
                }
            }
            else if (depotCount > 0)
            {
                // Turning the matrix off is refused whenever the depot count is positive, whatever
                // the previous state.
                return Conflict(new { ok = false, error = $"matrix_config_in_use ({depotCount} depositos)" });
            }

            // When the matrix is disabled, both criteria are stored as 0, whatever values the
            // request carried.
            var updated = await ActualizarMatrixConfigProductoAsync(
                _connectionString,
                id,
                req.ProductIsMatrix,
                req.ProductIsMatrix ? req.MatrixCriteria1 : 0L,
                req.ProductIsMatrix ? req.MatrixCriteria2 : 0L);
            // If zero rows are affected, the product is treated as missing, for example because it
            // was removed after the earlier read.
            if (updated == 0)
            {
                return NotFound(new { ok = false, error = "product_not_found" });
            }

            // Each tuple pairs the old value with the value just written, using the same zeroing
            // rule, so the audit matches what was stored.
            var changes = BuildProductBitacoraChanges(
                (nameof(before.ProductIsMatrix), before.ProductIsMatrix, req.ProductIsMatrix),
                (nameof(before.MatrixCriteria1), before.MatrixCriteria1, req.ProductIsMatrix ? req.MatrixCriteria1 : 0L),
                (nameof(before.MatrixCriteria2), before.MatrixCriteria2, req.ProductIsMatrix ? req.MatrixCriteria2 : 0L));

            // No audit entry is written when the change list is empty.
            if (changes.Count > 0)
            {
                await RegistrarBitacoraProductoAsync("updated", id, before.ProductKey, changes);
            }

            return Ok(new
            {
                ok = true,
                mensaje = req.ProductIsMatrix
                    ? "Configuracion matriz/colores actualizada."
                    : "Configuracion matriz/colores eliminada."
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "No se pudo actualizar matrix_config del producto SDK {Id}.", id);
            return StatusCode(500, new { ok = false, error = "DB_ERROR" });
        }
    }
}
