/*
 * Handles a POST that checks a payment request in a fixed order and then stores it. The order is
 * the date, access and client scope, the amount and receipt, the owning client, and each invoice
 * through a stored-procedure lookup. It then checks the amount against the invoices, the payment
 * complements and any earlier payment. Only after every check passes does it write the decoded PDF
 * and save one record whose JSON is the same object returned to the caller. Three locals (the PDF
 * path, the saved flag and the lock name) are shared with the outer finally, so every exit path
 * can delete an unsaved file and release a held lock.
 */
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class ContraReciboController : Controller
    {
        /// <summary>
        /// Takes the whole request as a JSON body; every rejection returns 400 with a single
        /// mensaje field, except the access check (Forbid) and unexpected errors (500).
        /// </summary>
        [HttpPost("/api/cr/pago-parcial")]
        public async Task<IActionResult> RegistrarPago([FromBody] PagoParcialRequest req)
        {
            // A missing or unparsable body arrives as null and is rejected before any database
            // work.
            if (req == null) return BadRequest(new { mensaje = "Petición vacía." });

            // Fecha del pago: el front la manda como FechaPago (yyyy-MM-dd) y el extractor como
            // DatosExtraidos.FechaPago; se acepta cualquiera de las dos. No se admiten fechas futuras.
            var fechaPago = NormalizarFechaPago(req.FechaPago, req.DatosExtraidos?.FechaPago);
            // Compared with the server's local date, so a payment dated today passes and only
            // later dates are refused.
            if (fechaPago > DateTime.Today)
                return BadRequest(new { mensaje = "Fecha de pago inválida." });

            // The using declaration keeps the connection alive until the method ends, after the
            // finally block, so the lock can be released on the same connection that took it.
            using var cn = new SqlConnection(_connectionString);
            // Stays null unless a per-client lock name has been assigned; the finally only tries
            // to release a lock when this is set.
            string? bloqueoCliente = null;
            string rutaPdf = "";
            // Turns true only after the database insert succeeds; any other exit leaves it false
            // so the finally removes the file written to disk.
            var pdfGuardado = false;
            try
            {
                // The inner catch turns any unexpected exception into a 500, while early returns
                // still pass through the outer finally for cleanup.
                try
                {
                    await cn.OpenAsync();

                    // Ownership: el CR debe pertenecer a un cliente al que el usuario está asignado.
                    if (req.IdContraRecibo > 0 && !await UsuarioPuedeAccederCR(req.IdContraRecibo))
                        return Forbid();

                    // Un cliente externo (portal) no puede registrar pagos a nombre de otro cliente: se
                    // fuerza ClienteId al cliente del portal.
                    req.ClienteId = ScopeClienteId(req.ClienteId);

                    // El monto total pagado lo captura el usuario; no puede quedar en 0.
                    if (req.Monto <= 0)
                        return BadRequest(new { mensaje = "El monto del pago debe ser mayor a cero." });

                    // El comprobante es obligatorio para los clientes; el personal interno puede
                    // registrar el pago sin adjuntarlo (en ese caso no se genera PDF).
                    if (!EsInterno() && string.IsNullOrWhiteSpace(req.PdfBase64))
                        return BadRequest(new { mensaje = "El comprobante de pago es obligatorio." });

                    // Worked cases: the request says 0 and the CR belongs to client 7, so 7 is
                    // used; the request says 5 and the CR belongs to 7, so it is rejected.
                    long clienteId = req.ClienteId;
                    if (req.IdContraRecibo > 0)
                    {
                        // Un CR siempre se valida contra el cliente al que pertenece, no contra lo
                        // que mande el frontend.
                        var clienteCrValue = await ObtenerClienteIdDeCR(cn, req.IdContraRecibo);
                        if (clienteCrValue == null)
                            return BadRequest(new { mensaje = "ContraRecibo no encontrado." });
                        if (clienteId > 0 && clienteId != clienteCrValue.Value)
                            return BadRequest(new { mensaje = "El cliente indicado no corresponde al ContraRecibo." });
                        clienteId = clienteCrValue.Value;
                    }
                    // Without a CR the client can only come from the scoped request value, so 0 or
                    // a negative value stops here.
                    if (clienteId <= 0)
                        return BadRequest(new { mensaje = "ClienteId requerido." });

                    var nombreCliente = await ObtenerNombreClienteFinal(cn, clienteId);
                    if (nombreCliente == null)
                        return BadRequest(new { mensaje = "Cliente no encontrado." });

                    // Blank and null entries are dropped, and duplicates ignoring case collapse to
                    // the first trimmed form, so [" A-1", "a-1", ""] becomes ["A-1"].
                    var facturasLimpias = (req.FacturasFiltradas ?? new List<string>())
                        .Where(f => !string.IsNullOrWhiteSpace(f))
                        .Select(f => f.Trim())
                        .Distinct(StringComparer.OrdinalIgnoreCase)
                        .ToList();
                    if (facturasLimpias.Count > 500)
                        return BadRequest(new { mensaje = "Más de 500 facturas por pago no se permite." });

                    var facturasDetalle = new List<DetalleFacturaPago>();
                    var facturasInvalidas = new List<string>();
                    // PagoCDP/UUID (Complemento de Pago) por factura, del mismo SP que valida la factura.
                    var complementoPorFolio = new List<string>();

                    // One stored-procedure call per invoice, which is why the list is capped at
                    // 500 above.
                    foreach (var folio in facturasLimpias)
                    {
                        // Both the folio as sent and a copy without hyphens ("A-001" and "A001")
                        // are passed, so the lookup can match either form.
                        var folioNormalizado = folio.Replace("-", "").Trim();
                        var spResult = await LlamarSpPagoParcial(cn, folio, folioNormalizado, clienteId);

                        // Unknown invoices are collected rather than failing at once, so one
                        // response can report all of them.
                        if (spResult == null)
                        {
                            facturasInvalidas.Add(folio);
                            continue;
                        }

                        var fila = (IDictionary<string, object>)spResult;
                        // A null total counts as zero in the portal amount check below.
                        var totalFactura = fila["TotalFactura"] != null ? Convert.ToDecimal(fila["TotalFactura"]) : 0m;

                        facturasDetalle.Add(new DetalleFacturaPago
                        {
                            Folio = folio,
                            Total = totalFactura
                        });

                        var pagoCdp = fila["PagoCDP"]?.ToString();
                        if (!string.IsNullOrWhiteSpace(pagoCdp))
                            complementoPorFolio.Add(pagoCdp);
                        // The folio itself is added alongside any PagoCDP, so the complement match
                        // below succeeds if either value is among the CR's expected ones.
                        complementoPorFolio.Add(folio);
                    }

                    // The count covers every invalid invoice, but only the first ten folios are
                    // listed in the message.
                    if (facturasInvalidas.Count > 0)
                        return BadRequest(new {
                            mensaje = $"{facturasInvalidas.Count} factura(s) no encontradas en el sistema: " +
                                    string.Join(", ", facturasInvalidas.Take(10)) + "."
                        });

                    // ─── 💰 Validación de monto total vs suma del detalle ───
                    // Aplica al portal (EsInterno()==false): el monto recibido no puede ser menor a la
                    // suma del detalle, con una tolerancia de $1.00 por redondeo. El personal interno
                    // puede registrar pagos sin folio en detalle.
                    if (!EsInterno())
                    {
                        // A portal payment with no invoices would make the amount check
                        // meaningless, so it is refused outright.
                        if (facturasDetalle.Count == 0)
                            return BadRequest(new { mensaje = "El pago del portal debe incluir al menos una factura en el detalle." });

                        // Worked case: invoices sum to 1,000.00, so 999.00 or more is accepted and
                        // 998.50 is rejected; overpayment is never rejected here.
                        const decimal TOLERANCIA_CENTAVOS = 1.00m;
                        var sumaDetalle = facturasDetalle.Sum(d => d.Total);
                        // Rounded to cents with the decimal default of midpoint to even before
                        // comparing.
                        var entranteBoveda = Math.Round(req.Monto, 2);

                        if (entranteBoveda < sumaDetalle - TOLERANCIA_CENTAVOS)
                            return BadRequest(new
                                {
                                    mensaje = $"El Monto total recibido (${req.Monto:N2}) no puede ser menor a la suma del detalle de facturas (${sumaDetalle:N2})."
                                });
                    }

                    // Si el CR ya tiene complementos esperados, al menos uno de los del pago debe coincidir.
                    if (req.IdContraRecibo > 0 && complementoPorFolio.Count > 0)
                    {
                        // The complement check only applies when the CR has expected complements;
                        // otherwise any complements are accepted.
                        if (await ContarComplementosEsperadosDeCR(cn, req.IdContraRecibo) > 0)
                        {
                            // Duplicates are removed before the query; the comparison used by
                            // Distinct is case-sensitive here.
                            var coincidentes = await ContarComplementosCoincidentesDeCR(cn, req.IdContraRecibo, complementoPorFolio.Distinct().ToList());
                            if (coincidentes == 0)
                                return BadRequest(new { mensaje = "Los complementos de pago no corresponden al ContraRecibo." });
                        }
                    }

                    if (req.IdContraRecibo > 0)
                    {
                        // For a CR, any earlier payment blocks a second one, whatever its amount.
                        var pagoRegistrado = await ObtenerPagoRegistradoDeCR(cn, req.IdContraRecibo);
                        if (!string.IsNullOrWhiteSpace(pagoRegistrado))
                            return BadRequest(new { mensaje = "El ContraRecibo ya tiene un pago registrado: " + pagoRegistrado + "." });
                    }
                    else
                    {
                        // Sin CR, se serializan los pagos del mismo cliente para evitar duplicados simultáneos.
                        bloqueoCliente = $"pago-parcial-cliente-{clienteId}";
                        // A negative result means the lock was not obtained; the name is cleared
                        // so the finally does not release a lock this request never held.
                        if (await AdquirirBloqueoAplicacion(cn, bloqueoCliente) < 0)
                        {
                            bloqueoCliente = null;
                            return BadRequest(new { mensaje = "Hay otro pago en proceso para este cliente. Intente nuevamente." });
                        }

                        // The lock stays held through the insert below, so this duplicate check
                        // and the save cannot interleave with another payment for the same client.
                        var pagoDuplicado = await BuscarPagoDuplicado(cn, Math.Round(req.Monto, 2), clienteId);
                        if (!string.IsNullOrWhiteSpace(pagoDuplicado))
                            return BadRequest(new { mensaje = "Ya existe un pago registrado con el mismo monto para este cliente: " + pagoDuplicado + "." });
                    }

                    var tsGenerado = DateTime.Now;
                    // CR payments get a timestamp plus "-CR" and the CR id; the others get the
                    // timestamp plus a 0–9999 suffix from the tick count.
                    var idUnico = req.IdContraRecibo > 0 ? $"{tsGenerado:yyyyMMddHHmmss}-CR{req.IdContraRecibo}" : $"{tsGenerado:yyyyMMddHHmmss}-{tsGenerado.Ticks % 10000}";

                    // El comprobante es opcional solo para el personal interno (validado arriba); sin
                    // adjunto no se guarda PDF (la ruta queda vacía).
                    if (!string.IsNullOrWhiteSpace(req.PdfBase64))
                    {
                        byte[] pdfBytes;
                        // Input that is not Base64 gets the same message as a non-PDF file.
                        try { pdfBytes = Convert.FromBase64String(req.PdfBase64); }
                        catch (FormatException) { return BadRequest(new { mensaje = "El archivo no es un PDF válido." }); }

                        // 5 MB es suficiente para un comprobante de pago (ticket / captura de transferencia).
                        if (pdfBytes.Length > 5 * 1024 * 1024)
                            return BadRequest(new { mensaje = "PDF demasiado grande (máx 5 MB)." });

                        // Runs after the size limit, so oversized input is refused before it is
                        // inspected.
                        if (!EsPdfValido(pdfBytes))
                            return BadRequest(new { mensaje = "El archivo no es un PDF válido." });

                        // The folder uses the extracted Rfc when present, otherwise the fixed
                        // "PDF-PAGOS" value, together with the client name.
                        var carpeta = CarpetaDePagos(req.DatosExtraidos?.Rfc ?? "PDF-PAGOS", nombreCliente);
                        // The random GUID keeps file names distinct even when two payments get the
                        // same idUnico.
                        rutaPdf = Path.Combine(carpeta, $"{idUnico}-{Guid.NewGuid():N}.pdf");

                        await System.IO.File.WriteAllBytesAsync(rutaPdf, pdfBytes);
                    }

                    // The same object is stored as JSON and returned, so the saved record and the
                    // response always match.
                    var respuesta = new
                    {
                        folioRecepcion = idUnico,
                        idContraRecibo = req.IdContraRecibo,
                        clienteId,
                        monto = req.Monto,
                        cliente = nombreCliente,
                        detalles = facturasDetalle,
                        datosExtraidos = req.DatosExtraidos,
                        esParcial = true
                    };

                    var usuario = UsuarioActual();
                    try
                    {
                        // The company falls back to "EMPRESA PRINCIPAL" when none is set; the last
                        // argument is always null here.
                        await GuardarPagoParcial(cn, req.IdContraRecibo, idUnico, req.Monto, rutaPdf,
                            JsonSerializer.Serialize(respuesta), usuario, _companyContext.EmpresaActual ?? "EMPRESA PRINCIPAL",
                            fechaPago, null);
                        pdfGuardado = true;
                    }
                    catch (SqlException ex) when (ex.Number == 2627 || ex.Number == 2601)
                    {
                        // SQL Server errors 2627 and 2601 are unique-key violations; pdfGuardado
                        // stays false, so the PDF written above is deleted in the finally.
                        return BadRequest(new { mensaje = "Estas facturas ya fueron pagadas" });
                    }

                    return Ok(respuesta);
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Error al registrar el pago del ContraRecibo {IdContraRecibo}", req?.IdContraRecibo);
                    // The caller gets a generic message; details only go to the log.
                    return StatusCode(500, new { mensaje = "Ocurrió un error al registrar el pago." });
                }
            }
            finally
            {
                // Si el pago no quedó registrado, el PDF escrito en disco queda huérfano y se borra.
                if (!pdfGuardado)
                    BorrarPdfHuerfano(rutaPdf);

                if (bloqueoCliente != null)
                {
                    try
                    {
                        // A failed release is logged and swallowed, so it cannot replace the
                        // response already chosen.
                        await LiberarBloqueoAplicacion(cn, bloqueoCliente);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogError(ex, "Error al liberar el bloqueo del pago.");
                    }
                }
            }
        }
    }
}
