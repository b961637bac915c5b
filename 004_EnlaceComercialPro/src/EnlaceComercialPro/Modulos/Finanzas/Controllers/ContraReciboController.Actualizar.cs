/*
 * Saves a supplier counter-receipt, which is a header plus one row per invoice folio, and
 * reschedules the invoices linked to it. Request-level checks run first without touching the
 * database: the caller must be internal, there must be at least one row, and folios must be
 * non-blank and unique. Everything after that runs on one connection and transaction. Each folio
 * is resolved and checked for duplicates. Only then is the previous receipt's state cleared, or a
 * new header inserted. The rows, provisions and marks are then written, invoices are rescheduled,
 * and the transaction is committed.
 */
using EnlaceComercialPro.Models;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class ContraReciboController : Controller
    {
        [NonAction] // no route template in the source
        [HttpPost]
        public async Task<IActionResult> ActualizarContraRecibo(MaestroContraRecibo data)
        {
            // Callers that are not internal are refused before the payload is inspected.
            if (!EsInterno()) return Forbid();

            if (data == null || data.Detalles == null || !data.Detalles.Any())
                return BadRequest(new { success = false, message = "Seleccione al menos una factura para el contrarecibo." });

            if (data.BusinessEntityID <= 0)
                return BadRequest(new { success = false, message = "El proveedor es obligatorio." });

            // Editar requiere un rol de Finanzas.
            if (data.IdContraRecibo > 0 && !_rolesModificarCR.Any(r => User.IsInRole(r)))
                return StatusCode(StatusCodes.Status403Forbidden,
                    new { success = false, message = "Sólo un usuario de Finanzas puede editar contrarecibos." });

            // Folios are trimmed in place, with null becoming empty, so the blank check, the
            // duplicate grouping and the later saves all use the same normalized value.
            foreach (var d in data.Detalles)
                d.Folio = (d.Folio ?? "").Trim();
            if (data.Detalles.Any(d => string.IsNullOrWhiteSpace(d.Folio)))
                return BadRequest(new { success = false, message = "Todos los renglones deben tener un folio." });

            // Grouping ignores case, so "A-10" and "a-10" count as a repeat, and the first
            // repeated key is the one reported.
            var folioVacioDup = data.Detalles.GroupBy(d => d.Folio, StringComparer.OrdinalIgnoreCase)
                .FirstOrDefault(g => g.Count() > 1);
            if (folioVacioDup != null)
                return BadRequest(new { success = false, message = "La factura '" + folioVacioDup.Key + "' está repetida en el contrarecibo." });

            using var cnn = new SqlConnection(_connectionString);
            await cnn.OpenAsync();
            using var txn = cnn.BeginTransaction();
            try
            {
                // For a new receipt this holds 0 until the insert below replaces it with the
                // generated id, which every later write and the response use.
                int idAnterior = data.IdContraRecibo;
                bool esEdicion = idAnterior > 0;

                long proveedor = data.BusinessEntityID;

                // Called before any query so that every later statement runs on this connection
                // and transaction.
                await ContraReciboRepository.PrepararTransaccionAsync(cnn, txn);

                // A negative result is treated as the check being unable to run and answered with
                // 503, while zero or more lets the save continue.
                if (await FacturaCRReglas.ProveedorYaLiquidadoAsync(cnn, txn, data.BusinessEntityID) < 0)
                {
                    txn.Rollback();
                    return StatusCode(StatusCodes.Status503ServiceUnavailable,
                        new { success = false, message = "No se pudo validar proveedor: revisa que exista un parámetro DIAS_CADUCIDAD_LIQUIDACION vigente." });
                }

                // These are read before anything is cleared, because the cleanup below needs the
                // old grouping date and transaction value.
                DateTime? fechaCRAnterior = null;
                long ocTransaccAnterior = 0;
                if (esEdicion)
                {
                    if (await ContraReciboRepository.ExisteContraReciboAsync(cnn, txn, idAnterior) == 0)
                        return NotFound(new { success = false, message = $"El contrarecibo #{idAnterior} ya no existe." });
                    if (await ContraReciboRepository.TieneAgrupacionRegistradaAsync(cnn, txn, idAnterior) > 0)
                        return BadRequest(new { success = false, message = "Para modificar, el siguiente estatus de la agrupación de CxP ya tiene avance; contacte a Finanzas." });
                    fechaCRAnterior = await ContraReciboRepository.GetFechaCRAgrupacionAsync(cnn, txn, idAnterior);
                    ocTransaccAnterior = await ContraReciboRepository.GetOCTransaccAnteriorAsync(cnn, txn, idAnterior) ?? 0;
                }

                // Every folio is resolved and checked here before any existing row is cleared or a
                // header inserted.
                var facturasResueltas = new List<(DetalleFactura Original, FacturaCRResuelta Res)>();
                foreach (var det in data.Detalles)
                {
                    var res = await ResolverFacturaCRAsync(cnn, txn, det.Folio, proveedor);
                    if (res.Error != null)
                        return BadRequest(new { success = false, message = res.Error });
                    // The tuple's default has a null Original, so a non-null Original means an
                    // earlier folio resolved to the same EntradaAlmacenID.
                    var facturaYaCapturada = facturasResueltas.FirstOrDefault(f => f.Res.EntradaAlmacenID == res.EntradaAlmacenID);
                    if (facturaYaCapturada.Original != null)
                        return BadRequest(new { success = false, message = $"La factura '{facturaYaCapturada.Original.Folio}' y la factura SIE '{det.Folio}' son la misma factura SIE." });
                    // The lookup is given the typed folio, the stored folio and the full folio, so
                    // a match on any of these forms is reported.
                    var repetida = await ContraReciboRepository.GetDuplicidadAsync(cnn, txn,
                        idAnterior, res.DocumentID, proveedor, det.Folio, res.FolioBd, res.FolioCompleto);
                    if (repetida != null)
                        return BadRequest(new { success = false, message = $"La factura {det.Folio} ya existe en el contrarecibo.id: {repetida}" });
                    facturasResueltas.Add((det, res));
                }

                if (esEdicion)
                {
                    // Previous marks are cleared only when a grouping date was found for the old
                    // receipt.
                    if (fechaCRAnterior is DateTime fecha)
                        await LimpiarMarcasCRAsync(cnn, txn, idAnterior, fecha, ocTransaccAnterior);
                    await ContraReciboRepository.LimpiarConceptosPasivoConsumidoAsync(cnn, txn, idAnterior);
                    await ContraReciboRepository.SetearProveedorDetalleSinMarcaAsync(cnn, txn, data, idAnterior);
                    await ContraReciboRepository.LimpiarFacturasAgrupacionCRAsync(cnn, txn, idAnterior);
                }
                else
                {
                    idAnterior = await ContraReciboRepository.InsertarContraReciboAsync(cnn, txn, data);
                }

                // Rows are numbered in request order starting at 1, so three invoices get 1, 2 and
                // 3.
                int emp = 1;
                // The date is formatted once with FormatoFechaSP for the provision call, while the
                // mark call below receives the DateTime itself.
                string suFormatoFechaCR = data.FechaCR.ToString(FormatoFechaSP);
                foreach (var (det, res) in facturasResueltas)
                {
                    await ContraReciboRepository.GuardarFacturaCRAsync(cnn, txn,
                        det.Folio, idAnterior, det.Planta, emp++, res.DocumentID);
                    await ContraReciboRepository.RegistraProvisionDeCRAsync(cnn, txn,
                        res.DocumentID, idAnterior, suFormatoFechaCR);
                    await ContraReciboRepository.MarcarOCTransaccCRAsync(cnn, txn,
                        idAnterior, det.Folio, res.DocumentID, data.FechaCR);
                }

                // Runs after all rows are written, and its count is returned to the client.
                int facturasReprogramadas = await ContraReciboRepository.ReprogramarFacturasCRAsync(cnn, txn, idAnterior);

                txn.Commit();
                return Ok(new { success = true, idGenerado = idAnterior, facturasReprogramadas });
            }
            catch (Exception ex)
            {
                // Any exception undoes the whole save, including a newly inserted header and any
                // cleared rows.
                txn.Rollback();
                _logger.LogError(ex, "Error al guardar contrarecibo");
                return StatusCode(StatusCodes.Status500InternalServerError,
                    new { success = false, message = "Error interno al guardar el contrarecibo." });
            }
        }
    }
}
