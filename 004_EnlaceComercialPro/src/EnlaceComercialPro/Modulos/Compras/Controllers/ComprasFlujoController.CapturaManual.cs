/*
 * Captures a supplier's CFDI invoice against a received purchase order. The request body is read
 * and the XML is parsed, and the invoice must pass the stamping, type, currency and receiver
 * checks before any database lock is taken. Two application locks are then taken on a dedicated
 * connection, one for the UUID and one for the order, so a concurrent capture of either gets 409
 * Conflict. While both locks are held, the order's state, issuer, amounts, SAT status and supplier
 * requirements are checked, and the invoice goes to the bridge service. The bridge's JSON is
 * returned as the response, and the finally block always releases the locks held.
 */
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        [HttpPost("Captura/Manual")]
        public async Task<IActionResult> CapturaManual([FromBody] JsonElement body)
        {
            // Declared outside both try blocks so the finally can release locks and dispose this
            // connection on every return path, including early BadRequest and Conflict returns.
            SqlConnection? cnBloqueo = null;
            // Each lock name is assigned only after its acquisition succeeds, so the finally
            // releases only locks that are actually held.
            string? bloqueoCfdi = null;
            string? bloqueoOc = null;
            try
            {
                // The inner try turns any unexpected exception into a 500 response, while the
                // outer finally still runs afterwards.
                try
                {
                    // A missing or non-numeric ocId, such as the string "15", becomes 0 and is
                    // rejected below; a non-integral number makes GetInt64 throw, which ends in
                    // the 500 catch.
                    var ocId = body.TryGetProperty("ocId", out var ocIdProp) && ocIdProp.ValueKind == JsonValueKind.Number
                        ? ocIdProp.GetInt64() : 0;
                    // A JSON null yields an empty string and is rejected as missing; a non-string
                    // value makes GetString throw and ends in the 500 catch.
                    var xml = body.TryGetProperty("xml", out var xmlProp)
                        ? xmlProp.GetString() ?? ""
                        : "";

                    if (ocId <= 0)
                        return BadRequest(new { ok = false, error = "Se requiere la orden de compra." });

                    if (string.IsNullOrWhiteSpace(xml))
                        return BadRequest(new { ok = false, error = "Se requiere el XML del CFDI." });

                    CfdiLeido cfdi;
                    try
                    {
                        // A parse failure is logged and reported as 400 instead of reaching the
                        // generic 500 handler.
                        cfdi = ParseCfdi(xml);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "No se pudo leer el XML del CFDI.");
                        return BadRequest(new { ok = false, error = "El XML del CFDI no es válido." });
                    }

                    if (string.IsNullOrWhiteSpace(cfdi.Uuid))
                        return BadRequest(new { ok = false, error = "El CFDI no tiene UUID (no está timbrado)." });

                    // Only the exact, case-sensitive value "I" passes.
                    if (cfdi.TipoDeComprobante != "I")
                        return BadRequest(new { ok = false, error = "El CFDI debe ser de tipo ingreso (I); se recibió " + cfdi.TipoDeComprobante + "." });

                    // The ?? operator short-circuits: the async receiver check runs only when the
                    // currency check returns null, so the first error found is returned.
                    var errorValidacion = ValidarMonedaMxn(cfdi) ?? await ValidarReceptorEmpresa(cfdi);
                    if (errorValidacion != null)
                        return BadRequest(new { ok = false, error = errorValidacion });

                    // Opened only after the cheap validations, so malformed requests never take
                    // locks.
                    cnBloqueo = new SqlConnection(_connectionString);
                    await cnBloqueo.OpenAsync();

                    // The UUID is upper-cased so that different casings of the same UUID map to
                    // one lock name.
                    var recursoCfdi = "captura-cfdi-" + cfdi.Uuid.ToUpper();
                    // A negative result means the lock was not obtained. The CFDI lock is taken
                    // before the order lock, so a failure on the order lock still leaves
                    // bloqueoCfdi set for release.
                    if (await AdquirirCandadoAsync(cnBloqueo, recursoCfdi) < 0)
                        return Conflict(new { ok = false, error = "Este CFDI ya se está capturando en otra sesión." });
                    bloqueoCfdi = recursoCfdi;

                    var recursoOc = $"captura-oc-{ocId}";
                    if (await AdquirirCandadoAsync(cnBloqueo, recursoOc) < 0)
                        return Conflict(new { ok = false, error = "Esta orden de compra ya se está capturando en otra sesión." });
                    bloqueoOc = recursoOc;

                    // A second connection handles all reads and writes, so the lock connection
                    // stays free for holding locks.
                    using var cn = new SqlConnection(_connectionString);

                    // A null result becomes 0, meaning no invoice is registered with this UUID.
                    var idFacturaExistente = (await BuscarFacturaPorUuid(cn, cfdi.Uuid.ToUpper())).GetValueOrDefault();
                    if (idFacturaExistente > 0)
                        return Conflict(new { ok = false, error = $"El CFDI ya está registrado en la factura {idFacturaExistente}." });

                    var estatusOc = await ObtenerEstatusOrdenCompra(cn, ocId);
                    if (!estatusOc.HasValue)
                        return NotFound(new { ok = false, error = $"No existe la orden de compra {ocId}." });

                    if (estatusOc.Value != EstatusOcRecibida)
                        return BadRequest(new { ok = false, error = $"La orden de compra {ocId} no está en el estatus requerido para capturar la factura." });

                    // A missing supplier becomes 0, and that value is passed to the issuer and
                    // requirements checks.
                    var idProveedor = (await ObtenerIdProveedorOrdenCompra(cn, ocId)).GetValueOrDefault();

                    if (await ContarEntradasOrdenCompra(cn, ocId) != 1)
                        return BadRequest(new { ok = false, error = "La orden de compra debe tener exactamente una entrada registrada." });

                    var errorEmisor = await ValidarEmisorProveedor(cn, cfdi, idProveedor, $"la orden de compra {ocId}");
                    if (errorEmisor != null)
                        return BadRequest(new { ok = false, error = errorEmisor + " No se capturó la factura." });

                    // A null result makes the base 0, which the next check rejects. The IVA is
                    // likewise 0 in that case.
                    var baseRecibida = await ObtenerBaseRecibida(cn, ocId);
                    var baseOc = Math.Round(baseRecibida?.Base ?? 0m, 2);
                    var ivaOc = Math.Round(baseRecibida == null ? 0m : baseRecibida.Iva, 2);

                    if (baseOc <= 0m)
                        return BadRequest(new { ok = false, error = $"La orden de compra {ocId} no tiene base recibida para facturar." });

                    // The discount is subtracted from the subtotal. For example, SubTotal 1000 and
                    // Descuento 50 give 950, and against a base of 952.30 the difference of 2.30
                    // is within the 5 tolerance. A non-positive result skips the base comparison
                    // entirely.
                    var subtotalCfdi = cfdi.SubTotal > 0m ? cfdi.SubTotal - cfdi.Descuento : 0m;
                    if (subtotalCfdi > 0m)
                    {
                        var diferenciaBase = Math.Abs(subtotalCfdi - baseOc);
                        if (diferenciaBase > 5m)
                            return BadRequest(new
                            {
                                ok = false,
                                error = $"El subtotal del CFDI ({subtotalCfdi:N2}) no coincide con la base recibida de la orden de compra {ocId} ({baseOc:N2}); diferencia: {diferenciaBase:N2}."
                            });
                    }

                    var ivaCfdi = Math.Round(cfdi.Iva16 + cfdi.Iva8 + cfdi.IvaOtro, 2);
                    // The tolerance is 1 plus 0.5% of the order's IVA. For example, an IVA of 1600
                    // gives 1 + 8 = 9, so a CFDI IVA of 1608.50 (difference 8.50) passes. An order
                    // IVA of 0 leaves a tolerance of 1.
                    var toleranciaIva = 1m + Math.Round(Math.Abs(ivaOc) * 0.005m, 2);
                    var diferenciaIva = Math.Abs(ivaCfdi - ivaOc);
                    if (diferenciaIva > toleranciaIva)
                        return BadRequest(new
                        {
                            ok = false,
                            error = $"El IVA del CFDI ({ivaCfdi:N2}) no coincide con el IVA de la orden de compra {ocId} ({ivaOc:N2}); diferencia: {diferenciaIva:N2}, tolerancia: {toleranciaIva:N2}."
                        });

                    var errorSat = await ValidarSatVigente(cfdi, true);
                    if (errorSat != null)
                        return BadRequest(new { ok = false, error = errorSat + " No se capturó la factura." });

                    var requisitos = await CargarRequisitosCFDI(cn, idProveedor);
                    var errorRequisitos = await ValidarRequisitosCFDI(cn, requisitos, cfdi);
                    if (errorRequisitos != null)
                        return BadRequest(new { ok = false, error = errorRequisitos });

                    // The CFDI is stored locally before the bridge call, so it exists even if the
                    // bridge later rejects the capture.
                    await RegistrarCfdiSiNoExiste(cn, cfdi);

                    // The bridge call is allowed up to 120 seconds.
                    using var http = _bridgeFactory.Create(TimeSpan.FromSeconds(120));
                    var payload = JsonSerializer.Serialize(new { ocId, serie = cfdi.Serie, folio = cfdi.Folio });
                    using var respuestaHttp = await http.PostAsync(
                        "api/compras/captura-oc" + ("?uuid=" + (cfdi.Uuid ?? "").Trim().ToUpperInvariant()),
                        new StringContent(payload, Encoding.UTF8, "application/json"));

                    var respuesta = await respuestaHttp.Content.ReadAsStringAsync();
                    var ok = false;
                    long idFactura = 0;
                    // Parsing is tolerant: a non-JSON body, or a non-boolean "ok", leaves ok false
                    // and idFactura at 0.
                    try
                    {
                        using var doc = JsonDocument.Parse(respuesta);
                        ok = doc.RootElement.TryGetProperty("ok", out var okProp) && okProp.GetBoolean();
                        if (doc.RootElement.TryGetProperty("idFactura", out var idFacturaProp) && idFacturaProp.ValueKind == JsonValueKind.Number)
                            idFactura = idFacturaProp.GetInt64();
                    }
                    catch
                    {
                    }

                    // The HTTP status is checked before the ok flag, so a failing status always
                    // gives 500, whatever the body says.
                    if (!respuestaHttp.IsSuccessStatusCode)
                    {
                        _logger.LogWarning("El servicio de captura respondió {Status}: {Respuesta}", (int)respuestaHttp.StatusCode, respuesta);
                        return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "El servicio de captura no respondió correctamente." });
                    }

                    if (!ok)
                    {
                        _logger.LogWarning("El servicio de captura rechazó la factura: {Respuesta}", respuesta);
                        // A 2xx response without ok=true is reported as 422, with the message
                        // taken from the bridge's body.
                        return StatusCode(StatusCodes.Status422UnprocessableEntity, new { ok = false, error = ExtraerMensaje(respuesta) });
                    }

                    // Registration and post-processing run only when the bridge returns a positive
                    // id. An exception from RegistrarCapturaFactura reaches the outer catch and
                    // gives a 500 response.
                    if (idFactura > 0)
                    {
                        await RegistrarCapturaFactura(idFactura, "CapturaOC");

                        // Post-processing is best effort: a failure is only logged and does not
                        // change the response.
                        try
                        {
                            await PostProcesarFacturaCfdi(cn, idFactura, cfdi.Uuid, idProveedor, xml);
                        }
                        catch (Exception ex)
                        {
                            _logger.LogWarning(ex, "No se pudo postprocesar el CFDI de la factura {IdFactura}.", idFactura);
                        }
                    }

                    try
                    {
                        // Saving the reference is best effort as well; it runs whether or not an
                        // id was returned.
                        await SetReferenciaCfdi(respuesta, cfdi.Serie, cfdi.Folio, cfdi.Uuid);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "No se pudo guardar la referencia del CFDI.");
                    }

                    // On success the bridge's raw JSON is passed through unchanged as the response
                    // body.
                    return Content(respuesta, "application/json");
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Error al capturar la factura contra la orden de compra.");
                    return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Error al capturar la factura." });
                }
            }
            finally
            {
                // The locks are released in reverse order of acquisition. Each release has its own
                // try block, so a failure on one does not skip the other or the disposal of the
                // connection.
                if (cnBloqueo != null)
                {
                    try
                    {
                        if (bloqueoOc != null)
                            await LiberarCandadoAsync(cnBloqueo, bloqueoOc);
                    }
                    catch
                    {
                    }

                    try
                    {
                        if (bloqueoCfdi != null)
                            await LiberarCandadoAsync(cnBloqueo, bloqueoCfdi);
                    }
                    catch
                    {
                    }

                    await cnBloqueo.DisposeAsync();
                }
            }
        }
    }
}
