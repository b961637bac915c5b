/*
 * Fills in the SAT and header data of a freshly cloned invoice from its original, within one SQL
 * transaction. ClonarDatosSatAsync copies the header fields, then builds the receiver's fiscal
 * record from the customer row with cfdRow as a fallback, and applies fixed defaults for anything
 * still empty. It then rewrites each matched partida's SAT row from the original line and
 * recalculates totals before committing. Failures in the header update, customer lookup or CFD
 * insert roll everything back. Failures in the CFD update, single partidas or the recalculation
 * are only logged, and the commit still happens.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        // Copia al documento clonado los datos de cabecera, los datos fiscales del receptor
        // y las partidas SAT del documento original, todo en una sola transacción.
        private async Task ClonarDatosSatAsync(
            dynamic header,
            long nuevoDocId,
            long clienteIdFinal,
            dynamic cfdRow,
            HashSet<string> cfdCols,
            bool tieneItemCFDiSAT,
            List<dynamic> partidasOriginales)
        {
            // Every statement below receives both con and tx, so the whole clone commits or rolls
            // back as one unit.
            using var con = new SqlConnection(_connectionString);
            await con.OpenAsync();
            using var tx = await con.BeginTransactionAsync();
            try
            {
                // Optional header values stay null when absent instead of being coerced to zero,
                // so the update can tell "not set" apart from a real 0.
                long? condicionPagoId = header.CondicionPagoId != null ? (long?)Convert.ToInt64(header.CondicionPagoId) : null;
                long? listaPreciosId = header.ListaPreciosId != null ? (long?)Convert.ToInt64(header.ListaPreciosId) : null;
                long? vendedorId = header.VendedorId != null ? (long?)Convert.ToInt64(header.VendedorId) : null;
                decimal? tipoCambio = header.TipoCambio != null ? (decimal?)Convert.ToDecimal(header.TipoCambio) : null;
                decimal? porcentajeDescuento = header.PorcentajeDescuento != null ? (decimal?)Convert.ToDecimal(header.PorcentajeDescuento) : null;
                string observaciones = (string)header.Observaciones;

                // Runs first and is not wrapped locally, so a failure here falls straight to the
                // outer catch and rolls back.
                await FacturasClonarCamposDatos.ActualizarCabeceraAsync(con, tx, nuevoDocId,
                    new FacturasClonarCamposDatos.CabeceraClon(condicionPagoId, listaPreciosId, vendedorId, tipoCambio, porcentajeDescuento, observaciones));

                // A non-positive clienteIdFinal means no override was chosen; for example, 0 falls
                // back to header.ClienteId, while 42 uses customer 42.
                long clienteId = clienteIdFinal <= 0 ? (long)Convert.ToInt64(header.ClienteId) : clienteIdFinal;
                dynamic cliente = await FacturasClonarCamposDatos.SelectClienteAsync(con, tx, clienteId);

                // Unlike the casts elsewhere, `as string` turns a non-string column into null and
                // so into "", and `?.` tolerates a customer row that was not found.
                string nombre = cliente?.RazonSocial as string ?? "";
                string codigoPostal = cliente?.CodigoPostal as string ?? "";
                string regimenFiscal = cliente?.RegimenFiscal as string ?? "";
                string rfc = cliente?.Rfc as string ?? "";
                // Starting values before cfdRow is read: uso and periodicidad empty, exportacion
                // "01" and metodoPago "PUE".
                string usoCfdi = "";
                string exportacion = "01";
                string periodicidad = "";
                string metodoPago = "PUE";

                // Name, postal code and regime from cfdRow only fill gaps left by the customer
                // row. Uso, exportacion, periodicidad and metodo from cfdRow always replace the
                // starting values when present and non-null.
                if (cfdRow != null)
                {
                    IDictionary<string, object> fila = (IDictionary<string, object>)cfdRow;
                    if (string.IsNullOrWhiteSpace(nombre) && fila.TryGetValue("RazonSocial", out var valorNombre) && valorNombre != null)
                        nombre = valorNombre.ToString();
                    if (string.IsNullOrWhiteSpace(codigoPostal) && fila.TryGetValue("CodigoPostal", out var valorCp) && valorCp != null)
                        codigoPostal = valorCp.ToString();
                    if (string.IsNullOrWhiteSpace(regimenFiscal) && fila.TryGetValue("RegimenFiscal", out var valorRegimen) && valorRegimen != null)
                        regimenFiscal = valorRegimen.ToString();
                    // Second fallback for the regime, tried only if neither the customer nor the
                    // RegimenFiscal column supplied one.
                    if (string.IsNullOrWhiteSpace(regimenFiscal) && fila.TryGetValue("RegimenFiscalReceptor", out var valorRegimenReceptor) && valorRegimenReceptor != null)
                        regimenFiscal = valorRegimenReceptor.ToString();
                    if (fila.TryGetValue("UsoCfdi", out var valorUso) && valorUso != null)
                        usoCfdi = valorUso.ToString();
                    if (fila.TryGetValue("Exportacion", out var valorExportacion) && valorExportacion != null)
                        exportacion = valorExportacion.ToString();
                    if (fila.TryGetValue("Periodicidad", out var valorPeriodicidad) && valorPeriodicidad != null)
                        periodicidad = valorPeriodicidad.ToString();
                    if (fila.TryGetValue("MetodoPago", out var valorMetodo) && valorMetodo != null)
                        metodoPago = valorMetodo.ToString();
                }

                // Last-resort defaults, so the CFD row never gets an empty name or postal code.
                if (string.IsNullOrWhiteSpace(nombre))
                    nombre = "PUBLICO EN GENERAL";
                if (string.IsNullOrWhiteSpace(codigoPostal))
                    codigoPostal = "00000";
                // The regime default depends on the RFC. Either of the two generic RFCs checked
                // here gives "616", and any other RFC, including empty, gives "601".
                if (string.IsNullOrWhiteSpace(regimenFiscal))
                {
                    bool rfcGenerico = string.Equals(rfc, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                        || string.Equals(rfc, "XEXX010101000", StringComparison.OrdinalIgnoreCase);
                    regimenFiscal = rfcGenerico ? "616" : "601";
                }
                // Only the generic RFCs get a default uso; for any other receiver usoCfdi can
                // remain empty.
                if (string.IsNullOrWhiteSpace(usoCfdi))
                {
                    if (string.Equals(rfc, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                        || string.Equals(rfc, "XEXX010101000", StringComparison.OrdinalIgnoreCase))
                        usoCfdi = "S01";
                }
                // cfdRow can hold an empty or blank MetodoPago that overwrote "PUE", so the
                // default is applied again.
                if (string.IsNullOrWhiteSpace(metodoPago))
                    metodoPago = "PUE";

                // The existing-row count picks the path: 0 inserts a new CFD row, and any other
                // count updates it.
                int cfdExistentes = await FacturasClonarCamposDatos.ContarCfdAsync(con, tx, nuevoDocId);
                var cfd = new FacturasClonarCamposDatos.CfdClon(rfc, nombre, codigoPostal, metodoPago, regimenFiscal, usoCfdi, exportacion, periodicidad);

                if (cfdExistentes == 0)
                {
                    // The statement is built before the try so its SQL text is available for the
                    // error log.
                    FacturasClonarCamposDatos.Sentencia sentencia = FacturasClonarCamposDatos.ConstruirInsertCfd(nuevoDocId, cfdCols, cfd);
                    string sql = sentencia.Sql;
                    try
                    {
                        await FacturasClonarCamposDatos.EjecutarAsync(con, tx, sentencia);
                        _logger.LogInformation(
                            "CFD clonado insertado para el documento {DocId} (cliente {ClienteId}): nombre {Nombre}, CP {CodigoPostal}, régimen {Regimen}, uso {UsoCfdi}.",
                            nuevoDocId, clienteId, nombre, codigoPostal, regimenFiscal, usoCfdi);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogError(ex, "Error al insertar el CFD clonado del documento {DocId}: {Error}. SQL: {Sql}", nuevoDocId, ex.Message, sql);
                        // Rethrown so that a failed insert aborts the whole clone through the
                        // outer rollback.
                        throw;
                    }
                }
                else
                {
                    // In contrast to the insert, a failed update is logged as a warning and the
                    // clone continues.
                    try
                    {
                        await FacturasClonarCamposDatos.ActualizarCfdAsync(con, tx, nuevoDocId, cfdCols, cfd);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "No se pudo actualizar el CFD clonado del documento {DocId}.", nuevoDocId);
                    }
                }

                // Partida SAT data is copied only when the flag is set and there are original
                // lines to copy from.
                if (tieneItemCFDiSAT && partidasOriginales.Count > 0)
                {
                    List<dynamic> partidasNuevas = await FacturasClonarCamposDatos.SelectPartidasAsync(con, tx, nuevoDocId);
                    // Lines are paired by position and the loop stops at the shorter list. With 3
                    // new and 5 original lines, only the first 3 pairs are processed, so both
                    // lists must be in the same order.
                    for (int i = 0; i < Math.Min(partidasNuevas.Count, partidasOriginales.Count); i++)
                    {
                        dynamic nueva = partidasNuevas[i];
                        dynamic original = partidasOriginales[i];
                        long partidaId = (long)Convert.ToInt64(nueva.PartidaId);
                        try
                        {
                            // Clears the new partida's SAT data before the copy is inserted below.
                            await FacturasClonarCamposDatos.EliminarPartidaSatAsync(con, tx, partidaId);

                            decimal cantidad = (decimal)Convert.ToDecimal(original.Cantidad ?? 0);
                            decimal precio = (decimal)Convert.ToDecimal(original.PrecioUnitario ?? 0);
                            // The value from ObtenerTasaImpuesto is treated as a percentage and
                            // the result is rounded to 2 decimals. For example, quantity 2 and
                            // price 50 with a returned rate of 16 give 2 × 50 × 16 / 100 = 16.00.
                            // The discount only reaches that call and is not subtracted from the 2
                            // × 50 base.
                            decimal impuesto = (decimal)Math.Round(
                                Convert.ToDecimal(original.Cantidad ?? 0) * Convert.ToDecimal(original.PrecioUnitario ?? 0)
                                * (decimal)ObtenerTasaImpuesto(
                                    Convert.ToDouble(original.Cantidad ?? 0),
                                    Convert.ToDouble(original.PrecioUnitario ?? 0),
                                    Convert.ToDouble(original.Descuento ?? 0),
                                    Convert.ToDouble(original.TasaIva ?? 0))
                                / 100m, 2);

                            string claveProdServ = (string)(original.ClaveProdServ ?? "");
                            string claveUnidad = (string)(original.ClaveUnidad ?? "");
                            string descripcion = (string)(original.Descripcion ?? "");
                            // importe is the plain product of quantity and price, for example 2 ×
                            // 50 = 100, with no discount applied.
                            decimal importe = cantidad * precio;
                            decimal tasaRetencionIva = (decimal)Convert.ToDecimal(original.TasaRetencionIva ?? 0);
                            decimal tasaRetencionIsr = (decimal)Convert.ToDecimal(original.TasaRetencionIsr ?? 0);
                            long productoId = (long)Convert.ToInt64(original.ProductoId ?? 0L);
                            string noIdentificacion = (string)(original.NoIdentificacion ?? "");
                            string unidad = (string)(original.Unidad ?? "");

                            // Missing fields on the original line become "", 0 or 0L, and
                            // ObjetoImp falls back to "02".
                            await FacturasModificarDatos.InsertarPartidaSatAsync(con, tx, new FacturasModificarDatos.PartidaSatFila(
                                partidaId, cantidad, claveProdServ, claveUnidad, descripcion, precio, importe,
                                tasaRetencionIva, tasaRetencionIsr, productoId, noIdentificacion, unidad, impuesto,
                                (string)(original.ObjetoImp ?? "02")));
                        }
                        catch (Exception ex)
                        {
                            // A failure on one partida is logged with its id, and the loop moves
                            // on to the next pair.
                            _logger.LogWarning(ex, "No se pudo clonar la partida SAT del documento {DocId}, partida {PartidaId}.", nuevoDocId, partidaId);
                        }
                    }
                }

                try
                {
                    // Runs after all partidas are written so the totals reflect the cloned lines;
                    // a failure here only logs and does not stop the commit.
                    await FacturasClonarCamposDatos.RecalcularTotalesAsync(con, tx, nuevoDocId);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "No se pudieron recalcular los totales del documento clonado {DocId}.", nuevoDocId);
                }

                // Reached only if no unhandled exception occurred; the logged warnings above do
                // not prevent it.
                await tx.CommitAsync();
                _logger.LogInformation("Datos SAT clonados correctamente en el documento {DocId}.", nuevoDocId);
            }
            catch
            {
                // Errors from the rollback itself are swallowed so that the exception rethrown
                // below is the original failure.
                try
                {
                    await tx.RollbackAsync();
                }
                catch
                {
                }
                throw;
            }
        }
    }
}
