/*
 * Issues a stamped tax invoice for one sales document through a local bridge. Timbrar opens one
 * SQL connection and checks which optional tables exist. It then loads the document, its currency
 * code, its CFDI extras, its line items and the customer's tax data. Fiscal fields are filled in
 * priority order: customer record, then the document's CFDI data, then fixed defaults. The
 * assembled payload is posted as JSON to the bridge, the returned invoice id and success flag are
 * read, and only when both show success is the local invoice updated; a failure of that update is
 * logged and does not change the response.
 */
using System.Net.Http;
using System.Text;
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    /// <summary>
    /// Route POST {documentId}/timbrar. nuevoClienteId replaces the document's own customer only
    /// when it is given and positive; zero or negative values are ignored.
    /// </summary>
    [HttpPost("{documentId}/timbrar")]
    public async Task<IActionResult> Timbrar(long documentId, long? nuevoClienteId = null)
    {
        try
        {
            // One connection serves every read below and is disposed when the method ends; the
            // local update call at the end is not given this connection.
            using var cn = new SqlConnection(_connectionString);
            await cn.OpenAsync();

            // The column list and table-existence flags steer which queries the helpers run; cols
            // and hasGastosXConceptos are passed again to the local update so it works from the
            // same schema view.
            var cols = await _schemaCache.GetColumnsAsync(cn, "nv_facturas");
            var hasGastosXConceptos = await _schemaCache.TableExistsAsync(cn, "nv_gastos_x_conceptos_factura");
            var hasMonedas          = await _schemaCache.TableExistsAsync(cn, "nv_monedas");
            var hasMonedasSdk       = await _schemaCache.TableExistsAsync(cn, "sdk_monedas");

            dynamic? doc = await GetDocumentoUnifiedAsync(cn, documentId);
            if (doc == null) return NotFound(new { message = "Documento no encontrado." });
            // Only status 1 may be stamped; a null status is rejected as well. Convert.ToInt64
            // accepts numeric values and numeric strings.
            if (doc.estatus == null || Convert.ToInt64(doc.estatus) != 1L)
                return BadRequest(new { success = false, message = "Solo se pueden timbrar documentos Completos (estatus = 1)." });

            // Currency stays MXN when neither currency table exists, the document has no currency
            // id, the lookup throws or it returns an empty code. nv_monedas is used over
            // sdk_monedas when both exist.
            string moneda = "MXN";
            if ((hasMonedas || hasMonedasSdk) && doc.moneda_Id != null)
            {
                try
                {
                    long monedaId = Convert.ToInt64(doc.moneda_Id);
                    string codigoMoneda = hasMonedas
                        ? await ObtenerCodigoMonedaAsync(cn, monedaId)
                        : await ObtenerCodigoMonedaSdkAsync(cn, monedaId);
                    if (!string.IsNullOrEmpty(codigoMoneda)) moneda = codigoMoneda;
                }
                catch (Exception ex)
                {
                    _logger.LogDebug(ex, "No se pudo resolver la moneda del documento");
                }
            }

            // CFDI extras are optional: a failing read leaves datosCfdi null, and the fallbacks
            // further down then skip it.
            dynamic? datosCfdi = null;
            try
            {
                datosCfdi = await ObtenerDatosCfdiAsync(cn, documentId, cols);
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "No se pudieron leer los datos CFDI del documento {DocumentId}", documentId);
            }

            List<dynamic> conceptos = await GetConceptosFacturaAsync(cn, documentId, hasGastosXConceptos);
            // A document without line items is rejected before any call to the bridge.
            if (conceptos.Count == 0) return BadRequest(new { message = "El documento no tiene conceptos." });

            long clienteId;
            if (nuevoClienteId.HasValue && nuevoClienteId.Value > 0)
                clienteId = nuevoClienteId.Value;
            else
                clienteId = (long)doc.cliente_Id;

            // Only the text before the first pipe is kept, e.g. "Tienda Norte | Centro" gives
            // "Tienda Norte". A pipe at index 0 fails the check, so the whole string is kept.
            string nombreAfin = (string)doc.razonsocial ?? "";
            int pipeIdx = nombreAfin.IndexOf("|");
            if (pipeIdx > 0) nombreAfin = nombreAfin.Substring(0, pipeIdx).Trim();

            // Example: name "Tienda Norte", serie "A", folio 125 gives "Tienda Norte - A125"; with
            // a blank name the title is just "A125".
            string titulo;
            if (!string.IsNullOrWhiteSpace(nombreAfin))
                titulo = $"{nombreAfin} - {doc.serie}{doc.folio}";
            else
                titulo = $"{doc.serie}{doc.folio}";

            // Fiscal fields start empty, with exportacion at "01". They are filled in this order:
            // customer record, then document CFDI data, then the defaults below.
            string usoCfdi     = "";
            string regimen     = "";
            string exportacion = "01";
            string metodoPago  = "";
            string formaPago   = "";
            string rfcCliente  = "";

            try
            {
                // The lookup uses the effective clienteId, so a replacement customer supplies its
                // own RFC and payment data. The as-casts turn non-string column values into empty
                // strings.
                dynamic? cliente = await ObtenerClienteAsync(cn, clienteId);
                if (cliente != null)
                {
                    string metodoCli = cliente.metodo_pago as string ?? "";
                    string formaCli  = cliente.forma_pago as string ?? "";
                    string usoCli    = cliente.uso_cfdi as string ?? "";
                    string rfc       = cliente.rfc as string;
                    if (rfc == null) rfc = "";
                    rfcCliente = rfc;
                    if (!string.IsNullOrEmpty(metodoCli)) metodoPago = metodoCli;
                    if (!string.IsNullOrEmpty(formaCli)) formaPago = formaCli;
                    if (!string.IsNullOrEmpty(usoCli)) usoCfdi = usoCli;
                }
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "No se pudieron leer los datos fiscales del cliente");
            }

            // CFDI values only fill fields the customer left blank. The exceptions are
            // regimen_fiscal and exportacion, which have no customer source and are taken whenever
            // present. usocfdi is a second spelling, checked only when uso_cfdi gave nothing.
            if (datosCfdi != null)
            {
                // The cast needs datosCfdi to be a dictionary-backed dynamic row; any other shape
                // throws InvalidCastException, which the outer catch turns into a 500.
                var extra = (IDictionary<string, object>)datosCfdi;
                if (string.IsNullOrWhiteSpace(metodoPago) && extra.TryGetValue("metodo_pago", out var mp) && mp != null)
                    metodoPago = mp.ToString();
                if (string.IsNullOrWhiteSpace(formaPago) && extra.TryGetValue("forma_pago", out var fp) && fp != null)
                    formaPago = fp.ToString();
                if (string.IsNullOrWhiteSpace(usoCfdi) && extra.TryGetValue("uso_cfdi", out var uc) && uc != null)
                    usoCfdi = uc.ToString();
                if (string.IsNullOrWhiteSpace(usoCfdi) && extra.TryGetValue("usocfdi", out var uc2) && uc2 != null)
                    usoCfdi = uc2.ToString();
                if (extra.TryGetValue("regimen_fiscal", out var rf) && rf != null)
                    regimen = rf.ToString();
                if (extra.TryGetValue("exportacion", out var exp) && exp != null)
                    exportacion = exp.ToString();
            }

            // These are the final defaults. usoCfdi depends on whether the RFC is one of the two
            // generic RFCs, compared ignoring case. regimen is defaulted only for those same two
            // RFCs and stays empty for all others.
            if (string.IsNullOrWhiteSpace(metodoPago)) metodoPago = "PPD";
            if (string.IsNullOrWhiteSpace(formaPago)) formaPago = "99";
            if (string.IsNullOrWhiteSpace(usoCfdi))
            {
                bool esGenerico = string.Equals(rfcCliente, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                               || string.Equals(rfcCliente, "XEXX010101000", StringComparison.OrdinalIgnoreCase);
                usoCfdi = esGenerico ? "S01" : "G03";
            }
            if (string.IsNullOrWhiteSpace(regimen))
            {
                if (string.Equals(rfcCliente, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(rfcCliente, "XEXX010101000", StringComparison.OrdinalIgnoreCase))
                    regimen = "616";
            }

            // The property names become the JSON keys the bridge receives, so renaming one changes
            // what the bridge reads. Nullable ids serialize as null when the document has none.
            // tipoCambio defaults to 1.0 and total to 0. Each line's descuento comes from
            // CalcularDescuentoLinea, given quantity, price, percentage and fixed discount, with
            // missing values taken as 0.
            var payload = new
            {
                documentId          = 0,
                clienteId,
                titulo,
                comments            = (string)doc.observaciones ?? "",
                ordenCompra         = "",
                moduleId            = (long)doc.estatus,
                serie               = (string)doc.serie ?? "",
                vendedorId          = doc.vendedor_Id != null ? (long?)Convert.ToInt64(doc.vendedor_Id) : null,
                almacenId           = doc.almacen_Id != null ? (long?)Convert.ToInt64(doc.almacen_Id) : null,
                monedaId            = doc.moneda_Id != null ? (long?)Convert.ToInt64(doc.moneda_Id) : null,
                moneda,
                tipoCambio          = doc.tipo_cambio != null ? Convert.ToDouble(doc.tipo_cambio) : 1.0,
                descuentoGlobalPerc = Convert.ToDouble(doc.descuento_global ?? 0),
                paymentTermId       = doc.condicion_pago_Id != null ? (long?)Convert.ToInt64(doc.condicion_pago_Id) : null,
                metodoPago,
                formaPago,
                usoCfdi,
                regimen,
                exportacion,
                total               = doc.total != null ? Convert.ToDouble(doc.total) : 0.0,
                productos = conceptos.Select((dynamic i) => new
                {
                    productoId     = (long)(i.producto_Id ?? 0L),
                    cantidad       = Convert.ToDouble(i.cantidad ?? 0),
                    precio         = Convert.ToDouble(i.precio ?? 0),
                    descripcion    = (string)(i.descripcion ?? ""),
                    clave          = (string)(i.clave ?? ""),
                    descuento      = (double)CalcularDescuentoLinea(
                                        Convert.ToDouble(i.cantidad ?? 0),
                                        Convert.ToDouble(i.precio ?? 0),
                                        Convert.ToDouble(i.porc_descuento ?? 0),
                                        Convert.ToDouble(i.descuento ?? 0)),
                    objetoImpuesto = (string)(i.objeto_imp ?? "02"),
                    claveProdServ  = (string)(i.clave_prod_serv ?? ""),
                    claveUnidad    = (string)(i.clave_unidad ?? ""),
                    unidad         = (string)(i.unidad ?? ""),
                    tasaIva        = Convert.ToDouble(i.tasa_iva ?? 0),
                    tasaIeps       = Convert.ToDouble(i.tasa_ieps ?? 0)
                }).ToList()
            };

            var timbreUrl = "api/facturacion/comprobantes/timbrar-preliquidado";
            // The bridge client is created without a timeout and then given 90 seconds; it is
            // disposed when the method ends.
            using var http = _bridgeFactory.Create(timeout: null);
            http.Timeout = TimeSpan.FromSeconds(90);
            var content = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");

            HttpResponseMessage response;
            string responseBody;
            try
            {
                // The body is read before the status check so it is available for parsing. A
                // TaskCanceledException not caused by the caller aborting is treated as the
                // 90-second timeout and answered with 504. A caller abort falls through to the
                // outer catch.
                response = await http.PostAsync(timbreUrl, content);
                responseBody = await response.Content.ReadAsStringAsync();
            }
            catch (TaskCanceledException ex) when (!HttpContext.RequestAborted.IsCancellationRequested)
            {
                _logger.LogWarning(ex, "Bridge timeout timbrando documentId={DocumentId}", documentId);
                return StatusCode(StatusCodes.Status504GatewayTimeout, new
                {
                    success = false,
                    message = $"El PAC no respondió a tiempo timbrando documentId={documentId}. Intenta de nuevo en unos minutos."
                });
            }

            // Non-success status codes from the bridge are passed through with a generic message;
            // the bridge body is not returned.
            if (!response.IsSuccessStatusCode)
                return StatusCode((int)response.StatusCode, new { message = "Error del PAC al timbrar." });

            // Field names are compared ignoring case, so every listed spelling hits the same
            // branch. A missing timbrado field counts as success, and only a JSON false marks
            // failure. A non-integer id leaves facturaTimbrarId at 0. When several matching fields
            // appear, the last one wins.
            long facturaTimbrarId = 0;
            bool timbradoOk = true;
            string errorPac = "";
            try
            {
                var jsonEl = JsonSerializer.Deserialize<JsonElement>(responseBody);
                foreach (var prop in jsonEl.EnumerateObject())
                {
                    if (prop.Name.Equals("facturaId", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("FacturaID", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("FacturaId", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("factura_id", StringComparison.OrdinalIgnoreCase))
                    {
                        if (prop.Value.TryGetInt64(out var fid)) facturaTimbrarId = fid;
                    }
                    else if (prop.Name.Equals("timbrado", StringComparison.OrdinalIgnoreCase))
                    {
                        if (prop.Value.ValueKind == JsonValueKind.False) timbradoOk = false;
                    }
                    else if (prop.Name.Equals("error", StringComparison.OrdinalIgnoreCase) ||
                             prop.Name.Equals("Error", StringComparison.OrdinalIgnoreCase) ||
                             prop.Name.Equals("mensaje", StringComparison.OrdinalIgnoreCase))
                    {
                        if (prop.Value.ValueKind == JsonValueKind.String)
                            errorPac = prop.Value.GetString() ?? "";
                    }
                }
            }
            catch (Exception ex)
            {
                // Unparsable JSON is only logged; the id stays 0, so the check below turns it into
                // a 400.
                _logger.LogDebug(ex, "Error parseando respuesta del bridge");
            }

            // Success needs both a positive id and no false timbrado flag. Otherwise the bridge's
            // error text, cleaned by LimpiarMensajeBridge with a fallback message, is returned as
            // a 400.
            if (!timbradoOk || facturaTimbrarId <= 0)
            {
                string motivo = LimpiarMensajeBridge(errorPac, "El timbrado no fue exitoso");
                _logger.LogWarning("Bridge devolvió fallo sin factura: documentId={DocumentId} error={Error}", documentId, motivo);
                return BadRequest(new { success = false, message = motivo });
            }

            if (facturaTimbrarId > 0)
            {
                try
                {
                    // The local invoice update runs only after stamping succeeded. If it fails,
                    // the failure is logged as a warning and the caller still gets 200 with the
                    // bridge response.
                    await ActualizarFacturaPorSerieFolioAsync(facturaTimbrarId, doc, moneda, datosCfdi, conceptos.ToList(),
                        hasMonedasSdk, cols, hasGastosXConceptos, clienteId);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "No se pudo actualizar la factura local facturaId={FacturaId}", facturaTimbrarId);
                }
            }

            // The bridge's JSON body is returned to the caller unchanged.
            return Ok(JsonSerializer.Deserialize<object>(responseBody));
        }
        catch (Exception ex)
        {
            // Any other exception ends here as a 500 with a generic message, including failures in
            // the document or line-item reads.
            _logger.LogError(ex, "Error timbrando documentId={DocumentId}", documentId);
            return StatusCode(StatusCodes.Status500InternalServerError, new { message = "Error interno del servidor." });
        }
    }
}
