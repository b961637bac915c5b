/*
 * Two PUT handlers validate a request body, pass the new tax or logistic values to a helper that
 * returns the affected row count and the values held before, and then record old and new pairs in
 * the product audit log. Each handler rejects bad input with 400 before any database call. Each
 * returns 404 when the helper reports no matching product. Database work sits in a try block that
 * logs the exception and returns a generic 500. The tax handler also queries the tax catalog to
 * check that the IVA rate and the retention IDs agree with it.
 */
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController : ControllerBase
    {
        // ---------------------------------------------------------------
        //  PUT /api/productos-sdk/{id}/impuestos-base
        //  Actualiza la sección "Información base" del producto: IVA,
        //  retención, importación, cuotas y objeto de impuesto.
        // ---------------------------------------------------------------
        [HttpPut("{id:long}/impuestos-base")]
        public async Task<IActionResult> ActualizarImpuestosBase(long id, [FromBody] ImpuestoBaseReq req)
        {
            // A missing or unreadable body yields 400 here, so every later line can dereference
            // req.
            if (req == null) return BadRequest(new { ok = false, error = "Body inválido" });

            // Percentages arrive on a 0 to 100 scale and are turned into fractions further down.
            if (req.TaxPerc < 0m || req.TaxPerc > 100m)
                return BadRequest(new { ok = false, error = "IVA fuera de rango (0-100)." });
            if (req.RetentionPerc < 0m || req.RetentionPerc > 100m)
                return BadRequest(new { ok = false, error = "Retención fuera de rango (0-100)." });

            // Zero passes and means no ID was given; the catalog is only consulted for IDs above
            // zero.
            if (req.TaxTypeID < 0 || req.RetentionTypeID < 0)
                return BadRequest(new { ok = false, error = "Los IDs de clave SAT deben ser mayores a 0." });

            if (req.CustomTaxPerc < 0m || req.CustomTaxPerc > 100m)
                return BadRequest(new { ok = false, error = "Título de importación fuera de rango (0-100)." });
            // Fee and fixed quota share the upper bound 99,999,999, and zero is accepted.
            if (req.CustomFee < 0m || req.CustomFee > 99999999m)
                return BadRequest(new { ok = false, error = "Derecho de trámite inválido." });
            if (req.Cuota < 0m || req.Cuota > 99999999m)
                return BadRequest(new { ok = false, error = "Cuota fija inválida." });

            // ObjetoImpuesto solo acepta valores '01','02','03'.
            var objImp = (req.ObjetoImpuesto ?? "").Trim();
            // An empty or whitespace value passes, so an absent ObjetoImpuesto reaches the helper
            // and the log as an empty string.
            if (objImp.Length > 0 && objImp != "01" && objImp != "02" && objImp != "03")
                return BadRequest(new { ok = false, error = "Objeto de impuesto inválido (debe ser 01, 02 o 03)." });

            // Normalizar a 6 decimales.
            decimal taxFraccion = decimal.Round(req.TaxPerc / 100m, 6);
            // For example, 16 becomes 0.16 and 10.66667 becomes 0.106667; these fractions, not the
            // request percentages, go to the helper and the audit log.
            decimal retFraccion = decimal.Round(req.RetentionPerc / 100m, 6);

            try
            {
                // Stays null when no IVA ID is sent; otherwise it holds the key used in error
                // messages.
                string claveSat = null;

                if (req.TaxTypeID > 0)
                {
                    // A null result means the ID is absent from the catalog, which ends the
                    // request with 400.
                    claveSat = await ObtenerClaveSatDeCatalogoAsync(_connectionString, req.TaxTypeID);
                    if (claveSat == null)
                        return BadRequest(new { ok = false, error = "El ID de IVA no existe en el catálogo Impuestos." });

                    // Tasa del catálogo si existe; si no, la tasa permitida por la ClaveSAT.
                    var taxPercCatalogo = await ObtenerTaxPercDefaultCatalogoAsync(_connectionString, req.TaxTypeID);
                    // The catalog's default rate wins and is converted to a fraction like the
                    // request value; the ClaveSAT rule applies only when the catalog has none, and
                    // if that is null too no rate check is made.
                    decimal? ivaPermitido = taxPercCatalogo.HasValue
                        ? decimal.Round((decimal)taxPercCatalogo.Value / 100m, 6)
                        : ObtenerTasaPermitidaPorClaveSat(claveSat);
                    if (ivaPermitido != null)
                    {
                        // Tolerancia de 0.0001 (0.01%) por redondeos del campo a 6 decimales.
                        var difIva = Math.Abs(ivaPermitido.Value - taxFraccion);
                        // Example: catalog 16 gives 0.16; a request of 15.99 gives 0.1599, a
                        // difference of exactly 0.0001, which passes; 15.98 differs by 0.0002 and
                        // is rejected.
                        if (difIva > 0.0001m)
                        {
                            return BadRequest(new {
                                ok = false,
                                error = $"La Clave SAT {claveSat} solo admite {(ivaPermitido.Value * 100m):0.##}% de IVA. Corrige el ID de IVA o el %."
                            });
                        }
                    }

                    // The IVA ID must not be a retention type.
                    if (await EsImpuestoDeRetencionAsync(_connectionString, req.TaxTypeID))
                        return BadRequest(new { ok = false, error = "La Clave SAT " + claveSat + " corresponde a una retención; no puede usarse como IVA." });
                }
                else if (taxFraccion > 0m)
                {
                    // A zero rate with no IVA ID is accepted; a positive rate needs an ID.
                    return BadRequest(new { ok = false, error = "Indica el ID de IVA cuando el % de IVA es mayor a cero." });
                }

                // Runs whether or not an IVA ID was given, so a retention ID is always checked
                // against the catalog.
                if (req.RetentionTypeID > 0 && !await EsImpuestoDeRetencionAsync(_connectionString, req.RetentionTypeID))
                    return BadRequest(new { ok = false, error = "El ID de retención no corresponde a una retención en el catálogo Impuestos." });

                // The helper receives the product id and the normalized values and returns the
                // prior record together with a row count.
                var (detPrevio, rows) = await ObtenerDetalleImpuestosBaseAsync(_connectionString, id,
                    new ImpuestosBaseValores(
                        TaxTypeID: req.TaxTypeID,
                        TaxFraccion: taxFraccion,
                        CustomTaxPerc: req.CustomTaxPerc,
                        CustomFee: req.CustomFee,
                        RetentionTypeID: req.RetentionTypeID,
                        RetentionFraccion: retFraccion,
                        ObjetoImpuesto: objImp,
                        Cuota: req.Cuota,
                        CuotaIVAsIEPS: req.CuotaIVAsIEPS));

                // The null prior record is tested before the row count, and each case gives 404
                // with its own message.
                if (detPrevio == null) return NotFound(new { ok = false, error = "Producto no encontrado en Softkey" });
                if (rows == 0) return NotFound(new { ok = false, error = "Producto no encontrado" });

                // Each tuple is a field label, the prior value and the new value; IVA and
                // retention are logged as fractions.
                var cambiosBit = ConstruirCambiosBitacora(new (string, object, object)[]
                {
                    ("Impuestos.TaxTypeID", detPrevio.TaxTypeID, req.TaxTypeID),
                    ("Productos.TaxPerc", detPrevio.TaxPerc, taxFraccion),
                    ("Productos.CustomTaxPerc", detPrevio.CustomTaxPerc, req.CustomTaxPerc),
                    ("Productos.CustomFee", detPrevio.CustomFee, req.CustomFee),
                    ("c_T45_CveImpuesto.TaxTypeID", detPrevio.RetentionTypeID, req.RetentionTypeID),
                    ("Impuestos.RetentionPerc", detPrevio.RetentionPerc, retFraccion),
                    ("ExtendedProperties.ObjetoImpuesto", detPrevio.ObjetoImpuesto, objImp),
                    ("ExtendedProperties.Cuota", detPrevio.Cuota, req.Cuota),
                    ("ExtendedProperties.CuotaIVAsIEPS", detPrevio.CuotaIVAsIEPS, req.CuotaIVAsIEPS)
                });

                // No product key is passed here, unlike the logistics handler, which takes it from
                // the prior record.
                await RegistrarBitacoraProductoAsync(
                    maestro: "Productos",
                    idMaestro: id,
                    productKey: null,
                    cambios: cambiosBit);

                return Ok(new { ok = true, mensaje = "Impuestos actualizados" });
            }
            catch (Exception ex)
            {
                // The exception detail goes only to the log; the client receives a fixed message.
                _logger.LogError(ex, "ActualizarImpuestosBase SDK #{Id}", id);
                return StatusCode(500, new { ok = false, error = "Error al actualizar el producto" });
            }
        }

        // ---------------------------------------------------------------
        //  PUT /api/productos-sdk/{id}/logistica
        //  Actualiza la sección "Atributos logísticos": pesos, embalaje,
        //  reorden y material peligroso.
        // ---------------------------------------------------------------
        [HttpPut("{id:long}/logistica")]
        public async Task<IActionResult> ActualizarLogistica(long id, [FromBody] LogisticaReq req)
        {
            if (req == null) return BadRequest(new { ok = false, error = "Body inválido" });

            // Zero is allowed for every measure and quantity; only negative values are rejected.
            if (req.ProductWeight < 0m || req.ProductWidth < 0m || req.ProductHeight < 0m ||
                req.ProductLength < 0m || req.ProductVolume < 0m || req.Packaging < 0 ||
                req.QtyPerBox < 0 || req.BoxesPerPallet < 0 || req.WeeksToDeliver < 0m ||
                req.ReorderEveryXDays < 0 || req.QtyMinimum < 0m || req.QtyMax < 0m)
                return BadRequest(new { ok = false, error = "Medidas, pesos y cantidades deben ser mayores o iguales a cero." });

            // A QtyMax of zero skips this comparison, so a minimum of 10 with a maximum of 0 is
            // accepted, while a minimum of 10 with a maximum of 5 is rejected.
            if (req.QtyMax > 0m && req.QtyMax < req.QtyMinimum)
                return BadRequest(new { ok = false, error = "El máximo no puede ser menor al mínimo." });

            // Null text counts as length zero, so these limits apply only to supplied values.
            if ((req.CveMaterialPeligroso ?? "").Length > 18 || (req.Embalaje ?? "").Length > 18)
                return BadRequest(new { ok = false, error = "Las claves EDI admiten máximo 18 caracteres." });
            if ((req.DescripEmbalaje ?? "").Length > 100)
                return BadRequest(new { ok = false, error = "La descripción del embalaje admite máximo 100 caracteres." });

            try
            {
                // The tuple order here is rows first, the reverse of the tax helper. Null text
                // fields are sent as empty strings.
                var (rows, detPrevio) = await ObtenerDetalleLogisticaProductoAsync(_connectionString, id,
                    new ProductoLogisticaValores(
                        ProductWeight: req.ProductWeight,
                        ProductWidth: req.ProductWidth,
                        ProductHeight: req.ProductHeight,
                        ProductLength: req.ProductLength,
                        ProductVolume: req.ProductVolume,
                        Packaging: req.Packaging,
                        QtyPerBox: req.QtyPerBox,
                        BoxesPerPallet: req.BoxesPerPallet,
                        UseShipping: req.UseShipping,
                        WeeksToDeliver: req.WeeksToDeliver,
                        ReorderEveryXDays: req.ReorderEveryXDays,
                        QtyMinimum: req.QtyMinimum,
                        QtyMax: req.QtyMax,
                        MaterialPeligroso: req.MaterialPeligroso ?? "",
                        CveMaterialPeligroso: req.CveMaterialPeligroso ?? "",
                        Embalaje: req.Embalaje ?? "",
                        DescripEmbalaje: req.DescripEmbalaje ?? ""));

                // Only the row count decides 404; a null prior record with rows above zero still
                // succeeds.
                if (rows == 0) return NotFound(new { ok = false, error = "Producto no encontrado" });

                // Without a prior record no audit entry is written, yet the response still reports
                // success.
                if (detPrevio != null)
                {
                    // Only these five fields go to the audit log; packaging, dimensions and
                    // hazardous material changes are not recorded.
                    var cambios = ConstruirCambiosBitacora(new (string, object, object)[]
                    {
                        ("Productos.QtyMinimum", detPrevio.QtyMinimum, req.QtyMinimum),
                        ("Productos.QtyMax", detPrevio.QtyMax, req.QtyMax),
                        ("Productos.ReorderEveryXDays", detPrevio.ReorderEveryXDays, req.ReorderEveryXDays),
                        ("Productos.WeeksToDeliver", detPrevio.WeeksToDeliver, req.WeeksToDeliver),
                        ("Productos.ProductWeight", detPrevio.ProductWeight, req.ProductWeight)
                    });

                    // The audit log is written only when the built change list is not empty.
                    if (cambios.Count > 0)
                        await RegistrarBitacoraProductoAsync(
                            maestro: "Productos",
                            idMaestro: id,
                            productKey: detPrevio.ProductKey,
                            cambios: cambios);
                }

                return Ok(new { ok = true, mensaje = "Atributos logísticos actualizados" });
            }
            catch (Exception ex)
            {
                // Same handling as the tax handler: log with the product id and return a generic
                // 500.
                _logger.LogError(ex, "ActualizarLogistica SDK #{Id}", id);
                return StatusCode(500, new { ok = false, error = "Error al actualizar el producto" });
            }
        }
    }
}
