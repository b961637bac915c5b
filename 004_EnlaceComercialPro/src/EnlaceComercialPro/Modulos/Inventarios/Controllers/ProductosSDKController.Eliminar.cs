/*
 * Deletes products one by one or in batches, removes one customer type's price, and reads a
 * product's taxes and kit parts, using the class's _connectionString, _logger and
 * RegistrarBitacoraProductoAsync. Every action hands the data work to ClienteSdkResolver and turns
 * its result into an HTTP response: deletion outcomes map to 200, 404, 409 or 500, and any
 * unexpected exception becomes a generic 500 without details. Changes are written to the product
 * log only after the resolver reports success, so a refused or failed deletion leaves no log
 * entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController : ControllerBase
    {
        /// <summary>
        /// Eliminación de un producto por el plugin. No existe → 404. Error técnico del
        /// borrado → 500. Cualquier otro bloqueo (referencias, kits, entregas pendientes)
        /// → 409 con el código, el motivo, el conteo de referencias, ejemplos, kits y
        /// cantidad pendiente de entrega. Al eliminar se registra en la bitácora del producto.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ProductosSDK")]
        [NonAction]
        [HttpDelete("{id:long}")]
        public async Task<IActionResult> EliminarPorSdk(long id)
        {
            // The try also covers opening the connection, so a connection failure ends in the
            // generic 500 instead of escaping the action.
            try
            {
                // The using declaration keeps the connection open until the try block ends,
                // including while the log entry is written.
                using var cn = await ClienteSdkResolver.AbrirConexion(_connectionString);
                // The single delete passes enOutboxSiOk as true, while the batch action passes
                // false for each id; the result carries everything the responses below read
                // (NoEncontrado, Ok, Code, Motivo, counts and key).
                var r = await ClienteSdkResolver.EliminarProductoConOutboxAsync(cn, id, enOutboxSiOk: true);
                if (r.NoEncontrado)
                    return NotFound(new { ok = false, error = "No se encontro el producto." });
                if (!r.Ok)
                {
                    // Only ERROR_ELIMINACION, matched with exact case, is treated as a server
                    // fault; every other refusal code, including any not named here, falls through
                    // to 409, e.g. PRODUCTO_EN_KITS returns 409 with the kits list.
                    if (string.Equals(r.Code, "ERROR_ELIMINACION", StringComparison.Ordinal))
                        return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = r.Motivo });
                    return Conflict(new
                    {
                        ok = false,
                        code = r.Code,
                        error = r.Motivo,
                        refCount = r.RefCount,
                        ejemplos = r.Ejemplos,
                        kits = r.Kits,
                        pendienteEntrega = r.PendienteEntrega
                    });
                }

                _logger.LogInformation("[SDK][PRODUCTOS] Producto {ProductId} ({Key}) eliminado físicamente por SDK.", id, r.ProductKey);
                // If writing the log entry throws, the catch returns 500 even though the resolver
                // already reported a successful deletion.
                await RegistrarBitacoraProductoAsync(
                    evento: "SDK_PRODUCTO_ELIMINADO",
                    productoId: id,
                    productKey: r.ProductKey,
                    cambios: new[] { new BitacoraProductoCambio("Código", null, DateTime.UtcNow) });
                return Ok(new { ok = true, mensaje = $"Producto '{r.ProductKey}' eliminado del comercial y programado para eliminar en Opendoor.", productId = id, productKey = r.ProductKey });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[SDK][PRODUCTOS] Error eliminando producto {ProductId}.", id);
                return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Ocurrió un error interno." });
            }
        }

        /// <summary>
        /// Eliminación masiva de productos. Por cada id distinto aplica las mismas reglas
        /// de bloqueo que el DELETE individual: los eliminados se registran en la bitácora
        /// con la marca de tiempo del lote, los bloqueados se devuelven con su código y
        /// motivo, y los ids inexistentes van a "noEncontrados". Un fallo en un id no
        /// aborta el lote.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ProductosSDK")]
        [NonAction]
        [HttpPost("eliminar-masivo")]
        public async Task<IActionResult> EliminarMasivoSdk([FromBody] EliminarMasivoReq req)
        {
            // A missing body, a null Ids or an empty array all return 400 before any database
            // work.
            if (req?.Ids == null || req.Ids.Length == 0)
                return BadRequest(new { ok = false, error = "Se requiere al menos un id." });
            // The limit is checked on the raw array before duplicates are removed, so 501 entries
            // are refused even if they hold only a few distinct ids.
            if (req.Ids.Length > 500)
                return BadRequest(new { ok = false, error = "Máximo 500 ids por lote." });

            var eliminados = new List<object>();
            var bloqueados = new List<object>();
            var noEncontrados = new List<long>();
            // One tick value is taken before the loop and passed to every log entry, so all
            // deletions of a batch share one stamp, while each change still carries its own
            // DateTime.UtcNow.
            var ts = DateTime.UtcNow.Ticks;

            try
            {
                // A single connection serves every id in the batch.
                using var cn = await ClienteSdkResolver.AbrirConexion(_connectionString);
                // Distinct drops repeated ids and keeps first occurrences in order, but total
                // below still reports req.Ids.Length, so for ids [5, 5, 7] total is 3 while the
                // three counts add up to at most 2.
                foreach (var fid in req.Ids.Distinct())
                {
                    // Because each id has its own try, an exception for one id becomes a blocked
                    // entry and the loop goes on; only failures outside the loop, such as opening
                    // the connection, abort the whole batch with 500.
                    try
                    {
                        // Each id lands in exactly one of the three lists: not found, deleted or
                        // blocked.
                        var r = await ClienteSdkResolver.EliminarProductoConOutboxAsync(cn, fid, enOutboxSiOk: false);
                        if (r.NoEncontrado) noEncontrados.Add(fid);
                        else if (r.Ok)
                        {
                            eliminados.Add(new { id = fid, productKey = r.ProductKey, productName = r.ProductName });
                            await RegistrarBitacoraProductoAsync(
                                evento: "SDK_PRODUCTO_ELIMINADO_MASIVO",
                                productoId: fid,
                                productKey: r.ProductKey,
                                cambios: new[] { new BitacoraProductoCambio("Código", null, DateTime.UtcNow) },
                                ts);
                        }
                        else
                        {
                            var code = r.Code;
                            // Unlike the single delete, the message is built from the code instead
                            // of passing Motivo through. PRODUCTO_EN_KITS and
                            // PRODUCTO_CON_MOVIMIENTOS get fixed texts, and PRODUCTO_REFERENCIADO
                            // and unknown codes use Motivo with a fallback. PENDIENTE_ENTREGA
                            // rounds the pending quantity to three decimals and prints three
                            // significant digits, so 12.3456 becomes "12.3".
                            var motivo =
                                string.Equals(code, "PRODUCTO_EN_KITS", StringComparison.Ordinal)
                                    ? "Producto es componente de uno o más kits."
                                    : string.Equals(code, "PRODUCTO_CON_MOVIMIENTOS", StringComparison.Ordinal)
                                        ? $"Producto con {r.RefCount} movimientos en el comercial."
                                        : string.Equals(code, "PRODUCTO_REFERENCIADO", StringComparison.Ordinal)
                                            ? (r.Motivo ?? "Producto con referencias en el comercial.")
                                            : string.Equals(code, "PENDIENTE_ENTREGA", StringComparison.Ordinal)
                                                ? $"Producto con {Math.Round(r.PendienteEntrega, 3):G3} de salidas pendientes de surtir en almacen (OpenDoor)."
                                                : (r.Motivo ?? "Producto no eliminado.");
                            // Blocked entries carry refCount and kits but, unlike the 409 of the
                            // single delete, not ejemplos or pendienteEntrega.
                            bloqueados.Add(new { id = fid, productKey = r.ProductKey, productName = r.ProductName, code, motivo, refCount = r.RefCount, kits = r.Kits });
                        }
                    }
                    catch (Exception exId)
                    {
                        // Un fallo en un id no aborta el lote: queda como bloqueado.
                        _logger.LogError(exId, "[SDK][PRODUCTOS] Error eliminando id {Id} en lote.", fid);
                        // Entries from this path have no productKey or productName, so readers of
                        // bloqueados must allow for their absence.
                        bloqueados.Add(new { id = fid, code = "ERROR_DB", motivo = "Error técnico al eliminar el producto." });
                    }
                }

                _logger.LogInformation("[SDK][PRODUCTOS] Eliminación masiva: {Total} solicitados, {Borrados} borrados, {Bloqueados} bloqueados, {NoEncontrados} no encontrados.",
                    req.Ids.Length, eliminados.Count, bloqueados.Count, noEncontrados.Count);
                // ok is true whenever the loop finishes, even if every id was blocked or not
                // found, so callers must read the counts.
                return Ok(new
                {
                    ok = true,
                    total = req.Ids.Length,
                    borradosCount = eliminados.Count,
                    bloqueadosCount = bloqueados.Count,
                    noEncontradosCount = noEncontrados.Count,
                    borrados = eliminados,
                    bloqueados,
                    noEncontrados
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[SDK][PRODUCTOS] Error en eliminación masiva.");
                return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Ocurrió un error interno." });
            }
        }

        /// <summary>
        /// Elimina el precio de un tipo de cliente (PreciosClientes) para el producto. Si se
        /// eliminó algo, registra en la bitácora los valores previos de precio, % sobre costo
        /// y % de precio.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ProductosSDK")]
        [HttpDelete("{id:long}/precios/{customerTypeId:long}")]
        public async Task<IActionResult> EliminarPrecioTipoClienteSdk(long id, long customerTypeId)
        {
            try
            {
                // The resolver receives the connection string rather than an open connection, and
                // returns how many rows it removed together with the values they held before
                // removal.
                var (total, previo) = await ClienteSdkResolver.EliminarPrecioTipoClienteAsync(_connectionString, id, customerTypeId);

                // The log is written only when something was removed and previous values came
                // back, recording each of the three fields going from its old value to null;
                // productKey is null because the key is not looked up here.
                if (total > 0 && previo != null)
                {
                    var origen = $"PreciosClientes[{customerTypeId}]";
                    await RegistrarBitacoraProductoAsync(
                        evento: "SDK_PRECIO_PADRON",
                        productoId: id,
                        productKey: null,
                        cambios: new[]
                        {
                            new BitacoraProductoCambio(origen + ".SalePrice", previo.SalePrice, null),
                            new BitacoraProductoCambio(origen + ".SalePriceCostPercent", previo.SalePriceCostPercent, null),
                            new BitacoraProductoCambio(origen + ".SalePricePercent", previo.SalePricePercent, null)
                        });
                }
                // Deleting a price that does not exist is not an error: the response is 200 with
                // deleted set to 0.
                return Ok(new { ok = true, deleted = total });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[SDK][PRODUCTOS] Error eliminando precio del producto {ProductId} para el tipo de cliente {Tipo}.", id, customerTypeId);
                return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Ocurrió un error interno." });
            }
        }

        /// <summary>
        /// Impuestos y retenciones configurados para el producto.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ProductosSDK")]
        [HttpGet("{id:long}/impuestos")]
        public async Task<IActionResult> ImpuestosPorProductoSdk(long id)
        {
            try
            {
                // Both lists come from one resolver call and are returned unchanged.
                var (impuestos, retenciones) = await ClienteSdkResolver.ObtenerImpuestosProductoAsync(_connectionString, id);
                return Ok(new { ok = true, impuestos, retenciones });
            }
            catch (Exception ex)
            {
                // Errors here are reported through ControllerSdkHelpers.RegistrarError with the
                // request context and an operation tag, not through _logger as in the delete
                // actions.
                ControllerSdkHelpers.RegistrarError(HttpContext, ex, "ProductosSDK.Impuestos", "Error consultando impuestos del producto.");
                return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Ocurrió un error interno." });
            }
        }

        /// <summary>
        /// Componentes del kit del producto y si el producto está marcado como kit.
        /// </summary>
        [Authorize(Policy = "Interno")]
        [RequiresPermission("ProductosSDK")]
        [HttpGet("{id:long}/kit")]
        public async Task<IActionResult> ComponentesKitSdk(long id)
        {
            try
            {
                // A failure while reading components still ends in 500; only the kit flag below
                // may fail quietly.
                var componentes = await ClienteSdkResolver.ObtenerComponentesKitAsync(_connectionString, id);
                // esKit starts false, so if EsKitAsync throws, the response reports false and the
                // exception is dropped without logging; a product can therefore show components
                // alongside esKit false.
                var esKit = false;
                try
                {
                    esKit = await ClienteSdkResolver.EsKitAsync(_connectionString, id);
                }
                catch
                {
                    // La marca de kit es opcional: si no se puede leer, se reporta como no kit.
                }
                return Ok(new { ok = true, esKit, componentes });
            }
            catch (Exception ex)
            {
                ControllerSdkHelpers.RegistrarError(HttpContext, ex, "ProductosSDK.Kit", "Error consultando componentes del kit.");
                return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Ocurrió un error interno." });
            }
        }
    }
}
