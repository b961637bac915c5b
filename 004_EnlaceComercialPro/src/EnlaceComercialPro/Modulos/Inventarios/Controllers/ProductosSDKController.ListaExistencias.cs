/*
 * Serves the product catalogue over HTTP: price history, a paged stock listing, a product's
 * available and total stock, its change log, and a POST that undoes an import batch. Each read
 * endpoint first awaits ScopeDepotsAsync for the caller's scope id and depot list, then calls a
 * static ProductosSDKService method with _connectionString and that scope. Success bodies carry
 * ok=true plus the data. Any exception is logged and returned as a 500 with ok=false and a fixed
 * message. The undo endpoint maps the service's ResultadoDeshacer to 404 or 409, and only on
 * success writes a bitacora entry through RegistrarBitacoraProductoAsync.
 * The class attributes, the stock read ({id:long}, served by the CatalogosMatriz piece's {id}) and the change log
 * ({id:long}/bitacora) repeated the built Controllers/ProductosSDKController.cs: they stand there only.
 */
using System.Collections.Concurrent;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Services;
using EnlaceSuite.Shared;
using SynoBex.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

/// <summary>
/// Controller del modulo de productos del SDK del ERP. Lista productos con su
/// stock operativo y permite deshacer lotes de importacion.
/// </summary>
public partial class ProductosSDKController : ControllerBase
{
    // =========================================================================
    // Historial de precios de un producto
    // =========================================================================

    /// <summary>
    /// Ultimos registros del historial de precios de un producto SDK.
    /// limit se acota entre 1 y 500.
    /// </summary>
    [HttpGet("{id:long}/historial-precios")]
    public async Task<IActionResult> HistorialPrecios(long id, [FromQuery] int limit = 50)
    {
        try
        {
            // Zero or negative values never reach the service: for example, 0 becomes 1 and 2000
            // becomes 500.
            limit = Math.Clamp(limit, 1, 500);
            // Scope is resolved before the query, so a failure resolving it also ends in the catch
            // below as a 500.
            var (scopeId, almacenes) = await ScopeDepotsAsync();
            var items = await ProductosSDKService.GetHistorialPreciosAsync(
                _connectionString, id, limit, scopeId, almacenes);
            return Ok(new { ok = true, items });
        }
        catch (Exception ex)
        {
            // The id is logged as a structured property, while the client only gets a generic
            // message.
            _logger.LogError(ex, "Error obteniendo historial de precios producto SDK {Id}", id);
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error al consultar el historial de precios." });
        }
    }

    // =========================================================================
    // Listado paginado
    // =========================================================================

    /// <summary>
    /// Lista paginada de productos SDK con stock. Filtros: q (codigo/descripcion),
    /// categoria, tipo (A/V/a/v), conStock. Orden: sortBy (Codigo|Descripcion|Stock),
    /// sortDir (asc|desc).
    /// </summary>
    [HttpGet("")]
    public async Task<IActionResult> Lista(
        [FromQuery] int page = 1,
        [FromQuery] int size = 10,
        [FromQuery] string? q = null,
        [FromQuery] string? categoria = null,
        [FromQuery] string? tipo = null,
        [FromQuery] bool conStock = false,
        [FromQuery] string? sortBy = null,
        [FromQuery] string? sortDir = null)
    {
        try
        {
            // Here the scope id is named id. There is no route id in this action.
            var (id, almacenes) = await ScopeDepotsAsync();
            // Clamping keeps offset non-negative and bounded. The largest offset is (10000 - 1) *
            // 100 = 999900, which fits in an int.
            size = Math.Clamp(size, 1, 100);
            page = Math.Clamp(page, 1, 10000);
            // Worked example: page 3 with size 10 gives offset 20, which skips the first two
            // pages.
            var offset = (page - 1) * size;

            // tipo is normalised by TipoParaFiltro before filtering. sortBy and sortDir go through
            // unchanged, so the service decides how to handle values outside
            // Codigo|Descripcion|Stock and asc|desc.
            var (productos, total) = await ProductosSDKService.GetListaAsync(
                _connectionString, q, categoria, TipoParaFiltro(tipo), conStock,
                sortBy, sortDir, offset, size, id, almacenes);

            // page and size are echoed after clamping, so the client sees the values actually used
            // and not the ones it asked for.
            return Ok(new
            {
                ok = true,
                total,
                page,
                size,
                items = productos
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error listando productos SDK");
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error al consultar el catalogo." });
        }
    }

    // =========================================================================
    // Rollback de un lote de importacion
    // =========================================================================

    /// <summary>
    /// Deshace un lote completo de importacion. Restaura cada
    /// producto a su estado anterior y registra el revert en
    /// BitacoraProductoCambios preservando el trail. El lote queda
    /// marcado como deshecho (no se puede volver a deshacer).
    /// </summary>
    [HttpPost("importaciones/{idLote:int}/deshacer", Name = "DeshacerImportacionProductos")]
    public async Task<IActionResult> DeshacerImportacion(int idLote)
    {
        // The route constraint only ensures an integer, so zero and negative ids are rejected here
        // before any database work.
        if (idLote <= 0)
            return BadRequest(new { ok = false, error = "IdLote invalido." });

        try
        {
            // Unauthenticated or unnamed identities are recorded as SISTEMA in the logs and in the
            // undo.
            var usuario = User.Identity?.Name ?? "SISTEMA";

            // The inner try catches failures of the undo and the bitacora write. The outer catch
            // only sees exceptions thrown before this point, and its log message tells the two
            // cases apart.
            try
            {
                // Solo se reconocen los campos de las dos listas fijas
                // (CamposCaract y CamposCaractDerivados); un campo ajeno
                // hace que el lote no se deshaga.
                var (resultado, productosRevertidos, totalEnLote) =
                    await ProductosSDKService.DeshacerImportacionAsync(
                        _connectionString, idLote, usuario,
                        campo => CamposCaract.ContainsKey(campo)
                                 || CamposCaractDerivados.Contains(campo));

                // Each listed outcome returns early with its own status. Any other result value
                // falls through to the success path below.
                switch (resultado)
                {
                    case ResultadoDeshacer.Ocupado:
                        // The batch is being undone concurrently, so this request made no change
                        // and can be retried later.
                        return StatusCode(StatusCodes.Status409Conflict,
                            new { ok = false, error = "Esta importacion se esta deshaciendo en otro proceso. Espere a que termine." });
                    case ResultadoDeshacer.NoEncontrado:
                        return NotFound(new { ok = false, error = "No se encontro el lote." });
                    // Undoing twice is refused, which keeps the batch's restore from being applied
                    // again.
                    case ResultadoDeshacer.YaDeshecho:
                        return StatusCode(StatusCodes.Status409Conflict,
                            new { ok = false, error = "Esta importacion ya fue deshecha previamente." });
                    // The service reports that nothing was modified, so no bitacora entry is
                    // written for this outcome.
                    case ResultadoDeshacer.CampoNoReconocido:
                        _logger.LogWarning("Deshacer lote {IdLote}: NewValue trae un campo ajeno a las dos listas fijas",
                            idLote);
                        return StatusCode(StatusCodes.Status409Conflict,
                            new { ok = false, error = "El lote contiene campos no reconocidos y no se deshizo (no se modifico informacion)." });
                }

                // Logged at warning level, so every completed undo stands out in the logs with its
                // user and counts.
                _logger.LogWarning("Deshacer lote {IdLote} por {Usuario}: {Revertidos}/{Total} restaurados",
                    idLote, usuario, productosRevertidos, totalEnLote);

                // Math.Max stops a negative count when more products are reported restored than
                // the batch total. Example: 10 in the batch and 7 restored gives 3 skipped. The
                // bitacora write that follows runs after the undo, so if it throws, the inner
                // catch returns 500 even though the products were already restored.
                var omitidos = Math.Max(0, totalEnLote - productosRevertidos);

                // Registrar el revert en la bitacora de productos.
                await RegistrarBitacoraProductoAsync(
                    accion: "DESHACER_ALTA",
                    skuProducto: null,
                    idProducto: null,
                    cambios: [new BitacoraProductoCambio("Deshacer",
                        anterior: null,
                        nuevo: $"Restaurados: {productosRevertidos}, omitidos: {omitidos}")],
                    idLoteImportacion: idLote);

                // A message is chosen from the skipped count. With 0 skipped it says everything
                // was restored. Otherwise it says skipped products had already been changed by
                // another session.
                var mensaje = omitidos <= 0
                    ? $"Importacion deshecha: {productosRevertidos} productos restaurados a su estado anterior al import."
                    : $"Importacion deshecha: {productosRevertidos} productos restaurados; {omitidos} omitidos porque ya habian sido modificados por otra sesion.";
                // Returns the counts as numbers and also the readable message, so clients need not
                // parse the text.
                return Ok(new
                {
                    ok = true,
                    restaurados = productosRevertidos,
                    omitidos,
                    mensaje
                });
            }
            catch (Exception ex)
            {
                // Covers both the service call and the bitacora write. The client gets the same
                // generic error for either.
                _logger.LogError(ex, "Error deshaciendo importacion {IdLote}", idLote);
                return StatusCode(StatusCodes.Status500InternalServerError,
                    new { ok = false, error = "Error al deshacer la importacion." });
            }
        }
        catch (Exception ex)
        {
            // Reached only for failures before the inner try, so no undo was attempted.
            _logger.LogError(ex, "Error preparando el deshacer de la importacion {IdLote}", idLote);
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error al deshacer la importacion." });
        }
    }
}
