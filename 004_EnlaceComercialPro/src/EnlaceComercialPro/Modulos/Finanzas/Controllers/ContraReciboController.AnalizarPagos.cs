/*
 * Takes an uploaded bank payment receipt PDF and tries to record it against a pending receipt
 * voucher (CR) of the same customer. Text from the first page yields candidate amounts and receipt
 * details, and the customer is fixed from the request or the user's claims. Each amount is tried
 * in order against the customer's pending vouchers. On a match, the PDF is stored and a payment
 * row is inserted. Otherwise nothing is recorded, and the response lists pending vouchers plus
 * invoices with no voucher for manual assignment.
 */
using System.Security.Claims;
using System.Text;
using System.Text.Json;
using System.Linq;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Middleware;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class ContraReciboController : Controller
    {
        /// <summary>
        /// Internal users may omit the PDF and give the amount, payment date and customer by hand;
        /// other users must upload a PDF and can only act for the customer in their own clienteid
        /// claim.
        /// </summary>
        [NonAction] // no route template in the source
        [HttpPost]
        public async Task<IActionResult> SubirYAnalizarPagos(
            IFormFile? archivoPdf,
            string fechaPagoManual,
            decimal? montoManual,
            int? clienteIdManual)
        {
            // Any exception not handled further down ends up in the outer catch and becomes a
            // generic 500 response.
            try
            {
                if (!EsInterno() && (archivoPdf == null || archivoPdf.Length == 0))
                    return BadRequest("No se recibió el archivo.");

                // An early check on the manual date alone, before any parsing; the date is
                // resolved again later once the receipt's own date has been extracted.
                if (ResolverFechaPago(fechaPagoManual, null) > DateTime.Today)
                    return BadRequest("La fecha de pago del CR no puede ser una fecha futura.");

                // Stays empty when an internal user sends no file, so the amount and detail
                // extraction below then runs on empty text.
                string textoPdf = "";
                var montosDetectados = new List<decimal>();

                if (archivoPdf != null && archivoPdf.Length > 0)
                {
                    // Size and format checks run before anything is written to disk, so rejected
                    // uploads never touch the temp folder.
                    if (archivoPdf.Length > MaxUploadBytes)
                        return BadRequest("El archivo PDF excede el tamaño máximo permitido (5 MB).");

                    if (!IsValidPdf(archivoPdf))
                        return BadRequest("El archivo no es un PDF válido.");

                    var tempPath = Path.GetTempPath();
                    // A GUID name keeps concurrent uploads from sharing a temp file.
                    var rutaTemp = Path.Combine(tempPath, Guid.NewGuid().ToString() + ".pdf");

                    using (var stream = new FileStream(rutaTemp, FileMode.Create))
                    {
                        await archivoPdf.CopyToAsync(stream);
                    }

                    // The finally deletes the temp copy even when PdfPig throws on a damaged
                    // document.
                    try
                    {
                        using (var pdf = UglyToad.PdfPig.PdfDocument.Open(rutaTemp))
                        {
                            // Page numbers in PdfPig start at 1; only this first page is read.
                            var pagina1 = pdf.GetPage(1);
                            // Caps the text at 1500 characters: a 4000-character page keeps its
                            // first 1500, and an 800-character page is kept whole.
                            textoPdf = pagina1.Text.Substring(0, Math.Min(1500, pagina1.Text.Length));
                            montosDetectados = ExtraerMontosDelTexto(textoPdf);
                        }
                    }
                    finally
                    {
                        if (System.IO.File.Exists(rutaTemp))
                            System.IO.File.Delete(rutaTemp);
                    }
                }

                // The manual amount is merged with the detected ones here. The order of the
                // resulting list matters, because the loop below takes the first amount that
                // matches a voucher.
                montosDetectados = ExtraerPagosMultiples(montosDetectados, montoManual);

                var datosComprobante = ExtraerDatosComprobante(textoPdf);

                if (!montosDetectados.Any())
                    return BadRequest("No se pudo detectar ningún monto en el comprobante.");

                if (EsInterno())
                {
                    if (!clienteIdManual.HasValue)
                    {
                        // An internal user with no manual customer falls back to their own
                        // clienteid claim, if it parses as an integer.
                        var claimInterno = User.Claims.FirstOrDefault(c => c.Type == "clienteid")?.Value;
                        if (!string.IsNullOrEmpty(claimInterno) && int.TryParse(claimInterno, out var clienteIdClaim))
                            clienteIdManual = clienteIdClaim;
                    }
                }
                else
                {
                    var claimCliente = User.Claims.FirstOrDefault(c => c.Type == "clienteid")?.Value;
                    // An external user needs a positive integer clienteid claim. A manual customer
                    // id that differs from it is refused, so these users can never look up another
                    // customer's vouchers.
                    if (string.IsNullOrEmpty(claimCliente) || !int.TryParse(claimCliente, out var clienteIdCliente) || clienteIdCliente <= 0)
                        return Forbid();

                    if (clienteIdManual.HasValue && clienteIdManual.Value != clienteIdCliente)
                        return Forbid();

                    clienteIdManual = clienteIdCliente;
                }

                // The connection is shared by every repository call below and is disposed when the
                // method returns.
                using var conn = new SqlConnection(_connectionString);

                // 🔥 VALIDACIÓN: Solo buscar CRs si el cliente está identificado
                if (!clienteIdManual.HasValue)
                {
                    return BadRequest("No se pudo identificar el cliente del CR. El comprobante de pago y el CR deben pertenecer al mismo cliente. No se puede proceder sin identificación del cliente.");
                }

                dynamic? crEncontrado = null;
                decimal montoSeleccionado = 0;

                // Tries each candidate amount in list order and keeps the first one with a pending
                // voucher for this customer. For example, with amounts [1500.00, 1740.00] and a
                // voucher only for 1740.00, montoSeleccionado becomes 1740.00.
                foreach (var monto in montosDetectados)
                {
                    crEncontrado = await PagosRepository.ExistePendienteConMontoAsync(conn, monto, clienteIdManual);
                    if (crEncontrado != null)
                    {
                        montoSeleccionado = monto;
                        break;
                    }
                }

                // No voucher matched, so nothing is recorded. The response instead lists what the
                // customer still owes, for manual assignment.
                if (crEncontrado == null)
                {
                    if (!clienteIdManual.HasValue)
                        return BadRequest("No se pudo identificar el cliente del CR.");

                    // With no match, the first amount in the list is reported as the receipt
                    // amount.
                    montoSeleccionado = montosDetectados.First();

                    // Collects every invoice folio already named in the stored JSON of this
                    // customer's vouchers, taking folioFactura first and then folio. For example,
                    // {"folios":[{"folioFactura":"A1"},{"folio":"B2"}]} adds A1 and B2.
                    var foliosYaPagados = new HashSet<string>();
                    var conCrJson = await PagosRepository.ObtenerConCrAsync(conn, clienteIdManual.Value);
                    foreach (var json in conCrJson)
                    {
                        try
                        {
                            using var doc = JsonDocument.Parse(json);
                            if (doc.RootElement.TryGetProperty("folios", out JsonElement foliosArr))
                            {
                                foreach (var f in foliosArr.EnumerateArray())
                                {
                                    if (f.TryGetProperty("folioFactura", out JsonElement folioVal))
                                        foliosYaPagados.Add(folioVal.GetString()!);
                                    else if (f.TryGetProperty("folio", out JsonElement folioVal2))
                                        foliosYaPagados.Add(folioVal2.GetString()!);
                                }
                            }
                        }
                        catch (Exception ex) { _logger.LogWarning(ex, "Error inesperado en Finanzas"); }
                    }

                    // Pending detail rows are read as dictionaries by column name, and rows whose
                    // folio is already in the paid set are dropped.
                    var detalles = (await PagosRepository.ObtenerDetallesPorFoliosAsync(conn, clienteIdManual))
                        .Select(x => (IDictionary<string, object>)x)
                        .Where(x => !foliosYaPagados.Contains(x["folio"].ToString()))
                        .ToList();

                    string razonSocialCliente = "";
                    if (clienteIdManual.HasValue)
                    {
                        var rs = await PagosRepository.ObtenerRazonSocialClienteAsync(conn, clienteIdManual.Value);
                        razonSocialCliente = rs ?? "Cliente Desconocido (No identificado)";
                    }

                    if (!detalles.Any() && !clienteIdManual.HasValue)
                        return BadRequest("No se encontraron facturas pendientes para este cliente.");

                    try
                    {
                        var contraRecibosPendientes = new List<ContraReciboAgrupado>();

                        // Rows are grouped by voucher id and their totals are summed. For example,
                        // voucher 12 with rows of 100.00 and 250.50 gives totalCR 350.50 and two
                        // invoices. Date, plant and customer come from the group's first row.
                        foreach (var grupo in detalles.GroupBy(x => Convert.ToInt32(x["idContraRecibo"])))
                        {
                            decimal totalCr = 0;
                            var facturasCr = new List<FacturaMini>();

                            foreach (var fila in grupo)
                            {
                                decimal totalFila = Convert.ToDecimal(fila["total"]);
                                totalCr += totalFila;
                                facturasCr.Add(new FacturaMini { folio = fila["folio"]?.ToString() ?? "", total = totalFila });
                            }

                            contraRecibosPendientes.Add(new ContraReciboAgrupado
                            {
                                idContraRecibo = grupo.Key,
                                fechaCR = grupo.First()["fechaCR"],
                                planta = grupo.First()["planta"]?.ToString() ?? "",
                                cliente = grupo.First()["cliente"]?.ToString() ?? "Cliente Desconocido",
                                totalCR = totalCr,
                                facturas = facturasCr
                            });
                        }

                        if (clienteIdManual.HasValue)
                        {
                            // Pending invoices with no voucher are filtered by the same paid-folio
                            // set and shown as one extra group.
                            var facturasSinCr = (await FacturasRepository.ObtenerFacturasPendientesAsync(conn, clienteIdManual.Value))
                                .Where(x => !foliosYaPagados.Contains((string)(x.folio?.ToString() ?? "")))
                                .ToList();

                            if (facturasSinCr.Any())
                            {
                                // The group needs a voucher id to assign to. A returned 0 is taken
                                // to mean none exists, so one is created, which makes this listing
                                // path write to the database.
                                int idCrSinAsignar = await PagosRepository.ObtenerIdCrSinAsignarAsync(conn, clienteIdManual.Value);
                                if (idCrSinAsignar == 0)
                                    idCrSinAsignar = await PagosRepository.CrearCrSinAsignarAsync(conn, clienteIdManual.Value);

                                decimal totalSinCr = 0;
                                var facturasSinCrMini = new List<FacturaMini>();

                                foreach (var factura in facturasSinCr)
                                {
                                    decimal totalFactura = Convert.ToDecimal(factura.total);
                                    totalSinCr += totalFactura;
                                    facturasSinCrMini.Add(new FacturaMini { folio = factura.folio?.ToString() ?? "", total = totalFactura });
                                }

                                contraRecibosPendientes.Add(new ContraReciboAgrupado
                                {
                                    idContraRecibo = idCrSinAsignar,
                                    fechaCR = DateTime.Now,
                                    planta = "Facturas sin CR",
                                    cliente = (string)(facturasSinCr.First().cliente?.ToString() ?? "Cliente Desconocido"),
                                    totalCR = totalSinCr,
                                    facturas = facturasSinCrMini
                                });
                            }
                        }

                        if (!contraRecibosPendientes.Any() && !clienteIdManual.HasValue)
                            return BadRequest("No se encontraron contra recibos pendientes para este cliente.");

                        // The customer name comes from the first group when there is one, and
                        // otherwise from the legal name looked up earlier.
                        string nombreCliente = !contraRecibosPendientes.Any()
                            ? razonSocialCliente ?? "Cliente Desconocido"
                            : contraRecibosPendientes.First().cliente;

                        // requiereAsignacionAvanzada tells the caller that no payment was saved
                        // and the user must choose where the amount goes.
                        return Ok(new
                        {
                            requiereAsignacionAvanzada = true,
                            montoPDF = montoSeleccionado,
                            clienteId = clienteIdManual,
                            nombreCliente,
                            contraRecibosPendientes,
                            datosExtraidos = new
                            {
                                rfc = datosComprobante.Rfc,
                                rastreo = datosComprobante.Rastreo,
                                cuenta = datosComprobante.Cuenta,
                                concepto = datosComprobante.Concepto,
                                fechaPago = datosComprobante.FechaPago
                            }
                        });
                    }
                    catch (Exception ex)
                    {
                        _logger.LogError(ex, "Error al agrupar los contra recibos pendientes");
                        return StatusCode(500, "Error al obtener los contra recibos pendientes.");
                    }
                }

                // Matched path: the voucher row is read as a dictionary by column name.
                var filaCr = (IDictionary<string, object>)crEncontrado;
                int idContraRecibo = Convert.ToInt32(filaCr["idContraRecibo"]);
                string clienteCr = filaCr["cliente"].ToString();

                // A voucher that already has a payment is refused, and the existing value is
                // quoted in the message.
                var pagoExistente = await PagosRepository.ObtenerPagoExistenteAsync(conn, idContraRecibo);
                if (!string.IsNullOrEmpty(pagoExistente))
                    return BadRequest("Este CR ya tiene un pago registrado (" + pagoExistente + ").");

                // The date is resolved again, now with the date extracted from the receipt, and
                // checked again against today.
                var fechaPago = ResolverFechaPago(fechaPagoManual, datosComprobante.FechaPago);
                if (fechaPago > DateTime.Today)
                    return BadRequest("La fecha de pago del CR no puede ser una fecha futura.");

                string rutaArchivo = "";

                if (archivoPdf != null)
                {
                    // The stored copy is filed by the receipt's RFC, or CLIENTE_DESCONOCIDO when
                    // none was read, together with the voucher's customer name.
                    string carpetaPdfs = CarpetaDePagos(
                        string.IsNullOrEmpty(datosComprobante.Rfc) ? "CLIENTE_DESCONOCIDO" : datosComprobante.Rfc,
                        clienteCr);

                    string folioArchivo = $"REC-{DateTime.Now:yyyyMMdd}-{idContraRecibo}";
                    // The GUID suffix keeps same-day uploads for the same voucher from overwriting
                    // each other. For voucher 42, the name is REC-<yyyyMMdd>-42_<32 hex
                    // digits>.pdf.
                    rutaArchivo = Path.Combine(carpetaPdfs, $"{folioArchivo}_{Guid.NewGuid():N}.pdf");

                    // The upload is copied a second time here. The file exists before the database
                    // insert, so the catches below must remove it if the insert fails.
                    using (var stream = new FileStream(rutaArchivo, FileMode.Create))
                    {
                        await archivoPdf.CopyToAsync(stream);
                    }
                }

                // Same format as the file prefix but with no GUID, so two recordings for the same
                // voucher on the same day get the same folio.
                string folioRecepcion = $"REC-{DateTime.Now:yyyyMMdd}-{idContraRecibo}";

                var detallesCr = await PagosRepository.ObtenerFacturasDelCrAsync(conn, idContraRecibo);

                // The same object is serialized into the payment row and returned, so the stored
                // JSON matches the response.
                var resultado = new
                {
                    folioRecepcion,
                    idContraRecibo,
                    monto = montoSeleccionado,
                    cliente = clienteCr,
                    detalles = detallesCr.Select(x => (IDictionary<string, object>)x).ToList(),
                    datosExtraidos = new
                    {
                        rfc = datosComprobante.Rfc,
                        rastreo = datosComprobante.Rastreo,
                        cuenta = datosComprobante.Cuenta,
                        concepto = datosComprobante.Concepto,
                        fechaPago = datosComprobante.FechaPago
                    },
                    esParcial = false
                };

                string usuario = UsuarioActual();

                try
                {
                    await PagosRepository.InsertarPagoAsync(conn,
                        idContraRecibo,
                        folioRecepcion,
                        montoSeleccionado,
                        rutaArchivo,
                        JsonSerializer.Serialize(resultado),
                        usuario,
                        _companyContext.EmpresaActual ?? "inner",
                        fechaPago,
                        null);
                }
                catch (SqlException sqlEx) when (sqlEx.Number == 547 || sqlEx.Number == 2601)
                {
                    // SQL Server errors 547 (constraint conflict) and 2601 (duplicate key in a
                    // unique index) become a 400 asking the user to retry, after the PDF that was
                    // just saved is deleted.
                    BorrarPdfHuerfano(rutaArchivo);
                    return BadRequest("Ya existe un pago registrado para esta CR o se generó un folio duplicado. Intente de nuevo.");
                }
                catch
                {
                    // Any other failure also deletes the saved PDF, then rethrows to the outer
                    // catch, which returns a 500.
                    BorrarPdfHuerfano(rutaArchivo);
                    throw;
                }

                return Ok(resultado);
            }
            catch (Exception ex)
            {
                // Logs the exception but gives the client only a generic message.
                _logger.LogError(ex, "Error al analizar el comprobante de pago");
                return StatusCode(500, "Error al procesar el pago o guardar el archivo.");
            }
        }
    }
}
