/*
 * Validates and saves a product's general catalog data in stages, returning an object with ok
 * false and an error code at the first failing stage. Checks of required fields, product type,
 * field lengths and key characters run first and need no database. Lookups of the current type,
 * movements, components and tax codes follow, then the update itself, whose result maps to
 * conflict or not-found responses. A change log built from the previous snapshot is written only
 * after a successful save, and any exception is logged and turned into a 500.
 */
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using SynoBex.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController : ControllerBase
    {
        /// <summary>
        /// The id from the route selects the product for every lookup, the update and the log
        /// entry.
        /// </summary>
        [HttpPut("{id}/general")]
        public async Task<IActionResult> ActualizarGeneral(long id, GeneralReq req)
        {
            if (req == null)
                return BadRequest(new { ok = false, error = "REQUEST_BODY_REQUIRED" });
            if (string.IsNullOrWhiteSpace(req.ProductKey))
                return BadRequest(new { ok = false, error = "PRODUCT_KEY_REQUIRED" });
            if (string.IsNullOrWhiteSpace(req.ProductName))
                return BadRequest(new { ok = false, error = "PRODUCT_NAME_REQUIRED" });
            if (!TiposProductoValidos.Contains(req.ProductTypeID))
                return BadRequest(new { ok = false, error = "INVALID_PRODUCT_TYPE" });

            // Whatever service flag the client sent is replaced by one derived from the type, so
            // type 4 always means service and any other type means not a service.
            req.ProductIsService = req.ProductTypeID == 4;
            req.ProductKey = req.ProductKey.Trim();
            req.ProductName = req.ProductName.Trim();
            // A null ClaveProdServ becomes an empty string, so the tax-code check and the saved
            // value always get a string.
            req.ClaveProdServ = (req.ClaveProdServ ?? "").Trim();

            // Only the first failing field is reported, in this order; a 31-character key with a
            // 250-character name yields INVALID_PRODUCT_KEY_LENGTH. Key and name are measured
            // after trimming, while barcode, SKU, GTIN, categories and unit are measured as sent.
            var errorLongitud = req.ProductKey.Length > 30 ? "INVALID_PRODUCT_KEY_LENGTH" : req.ProductName.Length > 200 ? "PRODUCT_NAME_LENGTH_EXCEEDED" : (req.BarCode ?? "").Length > 30 ? "PRODUCT_BARCODE_LENGTH_EXCEEDED" : (req.SKUCode ?? "").Length > 30 ? "PRODUCT_SKU_LENGTH_EXCEEDED" : (req.GTIN ?? "").Length > 30 ? "PRODUCT_GTIN_LENGTH_EXCEEDED" : new[] { req.Category1, req.Category2, req.Category3, req.Category4 }.Any(c => (c ?? "").Length > 20) ? "PRODUCT_CATEGORY_LENGTH_EXCEEDED" : (req.Unit ?? "").Length > 30 ? "PRODUCT_UNIT_LENGTH_EXCEEDED" : null;
            if (errorLongitud != null)
                return BadRequest(new { ok = false, error = errorLongitud });

            // The key must not contain angle brackets, quotes or control characters.
            if (req.ProductKey.IndexOfAny(new[] { '<', '>', '"', '\'' }) >= 0 || req.ProductKey.Any(char.IsControl))
                return BadRequest(new { ok = false, error = "INVALID_PRODUCT_KEY_CHARACTERS" });

            try
            {
                var actual = await ObtenerTipoActualAsync(_connectionString, id);
                if (actual == null)
                    return NotFound(new { ok = false, error = "PRODUCT_NOT_FOUND" });

                // The stored product counts as a service if its type is 4 or its service flag is
                // set. Switching between service and non-service is refused only when the product
                // already has movements.
                var esServicioActual = actual.Tipo == 4 || actual.EsServ;
                if (esServicioActual != req.ProductIsService && await TieneMovimientosAsync(_connectionString, id))
                    return Conflict(new { ok = false, error = esServicioActual ? "SERVICE_HAS_MOVEMENTS" : "PRODUCT_HAS_MOVEMENTS" });

                var tipoActual = actual.Tipo;
                if (tipoActual != req.ProductTypeID)
                {
                    // Moving to or from type 3 or 6 needs a product without movements; 1 to 3 with
                    // movements is refused, while 1 to 2 skips this lookup.
                    var tipoConMovimientos = tipoActual == 3 || tipoActual == 6 || req.ProductTypeID == 3 || req.ProductTypeID == 6;
                    if (tipoConMovimientos && await TieneMovimientosAsync(_connectionString, id))
                        return Conflict(new { ok = false, error = "PRODUCT_TYPE_CHANGE_WITH_MOVEMENTS" });

                    // Leaving type 3 is also refused while components exist. This check runs after
                    // the movement check, so a product with both gets the movement error.
                    if (tipoActual == 3 && await ContarComponentesAsync(_connectionString, id) > 0)
                        return Conflict(new { ok = false, error = "PRODUCT_TYPE_CHANGE_WITH_COMPONENTS" });
                }

                // A non-null result is an error code and ends the request before anything is
                // saved.
                var errorSat = await ValidarClavesSatAsync(_connectionString, req.ClaveProdServ, req.ClaveUnidad);
                if (errorSat != null)
                    return BadRequest(new { ok = false, error = errorSat });

                var valores = new ProductoGeneralValores(
                    req.ProductName,
                    req.ProductKey,
                    req.ProductDescription ?? "",
                    req.BarCode ?? "",
                    req.Category1 ?? "",
                    req.Category2 ?? "",
                    req.Category3 ?? "",
                    req.Category4 ?? "",
                    req.ProductTypeID,
                    req.ProductIsService,
                    req.AvailableForSale,
                    req.CanSaleNegative,
                    req.ClaveProdServ ?? "",
                    (req.ClaveUnidad ?? "").Trim().ToUpperInvariant(),
                    req.Unit ?? "",
                    req.SKUCode ?? "",
                    req.GTIN ?? "");

                // The update returns a result code plus the values stored before the change, which
                // the log uses.
                var (resultado, previo) = await ActualizarGeneralAsync(_connectionString, id, valores);

                // These conflict messages include the trimmed key instead of a fixed code.
                if (resultado == ResultadoGeneral.ClaveDeProductoBorrado)
                    return Conflict(new { ok = false, error = "La clave '" + req.ProductKey + "' pertenece a un producto borrado." });
                if (resultado == ResultadoGeneral.ClaveDuplicada)
                    return Conflict(new { ok = false, error = "La clave '" + req.ProductKey + "' ya existe." });
                // The product can still be reported missing here even after the earlier lookup
                // found it.
                if (resultado == ResultadoGeneral.NoEncontrado)
                    return NotFound(new { ok = false, error = "PRODUCT_NOT_FOUND" });

                // With no previous snapshot the save still succeeds but no log entry is written.
                if (previo != null)
                {
                    // Each entry pairs a field name with its old and new value; nulls in the
                    // request are shown as empty strings to match what was saved.
                    var cambios = new (string, object, object)[]
                    {
                        ("ProductName", previo.ProductName, req.ProductName),
                        ("ProductKey", previo.ProductKey, req.ProductKey),
                        ("BarCode", previo.BarCode, req.BarCode ?? ""),
                        ("Category1", previo.Category1, req.Category1 ?? ""),
                        ("Category2", previo.Category2, req.Category2 ?? ""),
                        ("Category3", previo.Category3, req.Category3 ?? ""),
                        ("Category4", previo.Category4, req.Category4 ?? ""),
                        ("ProductTypeID", previo.ProductTypeID, req.ProductTypeID),
                        ("AvailableForSale", previo.AvailableForSale, req.AvailableForSale),
                        ("CanSaleNegative", previo.CanSaleNegative, req.CanSaleNegative),
                        ("ClaveProdServ", previo.ClaveProdServ, req.ClaveProdServ ?? ""),
                        ("ClaveUnidad", previo.ClaveUnidad, req.ClaveUnidad ?? ""),
                        ("Unit", previo.Unit, req.Unit ?? ""),
                        ("SKUCode", previo.SKUCode, req.SKUCode ?? ""),
                        ("GTIN", previo.GTIN, req.GTIN ?? "")
                    };
                    await RegistrarBitacoraProductoAsync("ACTUALIZAR_GENERAL", id, req.ProductKey, ConstruirDetalleCambios(cambios), null);
                }

                return Ok(new { ok = true, mensaje = "Producto actualizado." });
            }
            catch (Exception ex)
            {
                // The product id goes into the log; the response carries only a generic code.
                _logger.LogError(ex, "Error al actualizar datos generales del producto {Id}", id);
                return StatusCode(500, new { ok = false, error = "INTERNAL_ERROR" });
            }
        }
    }
}
