/*
 * Turns a quote-to-invoice request into an invoice on an external ERP bridge. The endpoint reads
 * header fields and item lines from the JSON body, checks the quote id, the line count and each
 * line's IVA range, and builds an outgoing payload whose property names differ from the incoming
 * ones. It posts that payload as JSON to the bridge, then scans the reply for a document number, a
 * success flag and a message. A positive document number with no explicit failure flag returns 200
 * with that number; any other outcome returns a 400, a 504, the bridge's own status code, or a 500
 * from the outer catch.
 */
using System.Text;
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        [HttpPost("generar")]
        public async Task<IActionResult> GenerarFactura([FromBody] JsonElement body)
        {
            // Any exception not handled inside, including one from a client-aborted request, is
            // logged and answered with a generic 500.
            try
            {
                // A missing or non-positive quote id stops the request with 400 before any other
                // field is read.
                long presupuestoId = body.TryGetProperty("presupuestoId", out var pid) && pid.TryGetInt64(out long v) ? v : 0;
                if (presupuestoId <= 0) return BadRequest(new { message = "PRESUPUESTO_ID_REQUERIDO" });

                // String fields take a value only when the property is a JSON string; otherwise
                // they fall back to empty or a SIN_* placeholder, so the payload never carries
                // null text.
                string clienteId = body.TryGetProperty("cliente_id", out var cid) && cid.ValueKind == JsonValueKind.String ? cid.GetString() ?? "" : "";
                string direccion = body.TryGetProperty("direccion1", out var dir) && dir.ValueKind == JsonValueKind.String ? dir.GetString() ?? "" : "";
                string formaPago = body.TryGetProperty("forma_pago", out var fp) && fp.ValueKind == JsonValueKind.String ? fp.GetString() ?? "" : "";
                string nombreCli = body.TryGetProperty("nombre_cliente", out var nc) && nc.ValueKind == JsonValueKind.String ? nc.GetString() ?? "SIN_NOMBRE" : "SIN_NOMBRE";
                string ciudad = body.TryGetProperty("ciudad", out var ciu) && ciu.ValueKind == JsonValueKind.String ? ciu.GetString() ?? "SIN_CIUDAD" : "SIN_CIUDAD";
                string codPost = body.TryGetProperty("cod_postal", out var cp) && cp.ValueKind == JsonValueKind.String ? cp.GetString() ?? "SIN_COD_POSTAL" : "SIN_COD_POSTAL";
                // Defaults to 1.0 when absent and is sent to the bridge as tipoCambio.
                double finalDto = body.TryGetProperty("dto", out var dt) && dt.TryGetDouble(out double d) ? d : 1.0;
                string email = body.TryGetProperty("email", out var em) && em.ValueKind == JsonValueKind.String ? em.GetString() ?? "SIN_EMAIL" : "SIN_EMAIL";

                // Each array element becomes one outgoing line: quantity defaults to 1, price and
                // the numeric zone fields default to 0, and strings default to empty.
                var lineasPayload = new List<object>();
                if (body.TryGetProperty("lineas", out var ln) && ln.ValueKind == JsonValueKind.Array)
                {
                    foreach (var lin in ln.EnumerateArray())
                    {
                        long nArticulo = lin.TryGetProperty("articulo_id", out var aid) && aid.TryGetInt64(out long av) ? av : 0;
                        double qty = lin.TryGetProperty("cantidad", out var can) && can.TryGetDouble(out double cv) ? cv : 1.0;
                        double precio = lin.TryGetProperty("precio", out var pr) && pr.TryGetDouble(out double pv) ? pv : 0.0;
                        string descripcion = lin.TryGetProperty("comentario", out var com) && com.ValueKind == JsonValueKind.String ? com.GetString() ?? "" : "";
                        string categoria = lin.TryGetProperty("categoria", out var cat) && cat.ValueKind == JsonValueKind.String ? cat.GetString() ?? "" : "";
                        double iva = lin.TryGetProperty("iva", out var ivaEl) && ivaEl.TryGetDouble(out double ivaV) ? ivaV : 0;
                        string sageArtCode = lin.TryGetProperty("sage_art_code", out var sac) && sac.ValueKind == JsonValueKind.String ? sac.GetString() ?? "" : "";
                        string sageArtName = lin.TryGetProperty("sage_art_name", out var san) && san.ValueKind == JsonValueKind.String ? san.GetString() ?? "" : "";
                        string comment1ZONE = lin.TryGetProperty("comment1ZONE", out var cz) && cz.ValueKind == JsonValueKind.String ? cz.GetString() ?? "" : "";
                        string comment2ZONE = lin.TryGetProperty("comment2ZONE", out var cz2) && cz2.ValueKind == JsonValueKind.String ? cz2.GetString() ?? "" : "";
                        double comment4ZONE = lin.TryGetProperty("comment4ZONE", out var cz4) && cz4.TryGetDouble(out double cz4v) ? cz4v : 0.0;
                        double comment5ZONE = lin.TryGetProperty("comment5ZONE", out var cz5) && cz5.TryGetDouble(out double cz5v) ? cz5v : 0.0;
                        string prodId = lin.TryGetProperty("prodId", out var prodEl) && prodEl.ValueKind == JsonValueKind.String ? prodEl.GetString() ?? "" : "";

                        // Names change on the way out: categoria goes out as clave, iva as
                        // descuento, sage_art_code as objetoImpuesto, sage_art_name as
                        // claveProdServ, comment1ZONE and comment2ZONE as claveUnidad and unidad,
                        // comment4ZONE and comment5ZONE as tasaIva and tasaIeps, and prodId as
                        // comentario.
                        lineasPayload.Add(new
                        {
                            productoId = nArticulo,
                            cantidad = qty,
                            precio = precio,
                            descripcion = descripcion,
                            clave = categoria,
                            descuento = iva,
                            objetoImpuesto = sageArtCode,
                            claveProdServ = sageArtName,
                            claveUnidad = comment1ZONE,
                            unidad = comment2ZONE,
                            tasaIva = comment4ZONE,
                            tasaIeps = comment5ZONE,
                            comentario = prodId
                        });
                    }
                }

                // The count is zero both when lineas is missing or not an array and when it is an
                // empty array.
                if (lineasPayload.Count == 0) return BadRequest(new { message = "SIN_LINEAS" });

                // This second pass over the same array runs after the payload is built; the first
                // line outside the range stops the request, lines without iva are not checked, and
                // both bounds are inclusive, so 0 and 100 pass.
                if (body.TryGetProperty("lineas", out var linCheck) && linCheck.ValueKind == JsonValueKind.Array)
                {
                    foreach (var lChk in linCheck.EnumerateArray())
                    {
                        if (lChk.TryGetProperty("iva", out var iChk) && iChk.TryGetDouble(out double iVal))
                        {
                            if (iVal < 0 || iVal > 100) return BadRequest(new { success = false, message = "VALIDATION_ERROR: El IVA de la linea debe estar entre 0 y 100%" });
                        }
                    }
                }

                double subTotalBd = 0.0;
                // A positive presupuesto_total is used as sent; otherwise the subtotal is rebuilt
                // from the lines. The reset is needed because TryGetDouble may already have
                // written a zero or negative value.
                if (!body.TryGetProperty("presupuesto_total", out var bPropEl) || !bPropEl.TryGetDouble(out subTotalBd) || subTotalBd <= 0)
                {
                    subTotalBd = 0.0;
                    if (body.TryGetProperty("lineas", out var lChk2) && lChk2.ValueKind == JsonValueKind.Array)
                    {
                        foreach (var l in lChk2.EnumerateArray())
                        {
                            // Unlike the payload loop, a missing cantidad counts as 0 here, so
                            // that line adds nothing. The line's iva acts as a discount percent:
                            // cantidad 2, precio 50 and iva 10 give 2 * 50 * 0.9 = 90.
                            double qty = l.TryGetProperty("cantidad", out var qEl) && qEl.TryGetDouble(out double qVal) ? qVal : 0.0;
                            double prc = l.TryGetProperty("precio", out var prEl) && prEl.TryGetDouble(out double prVal) ? prVal : 0.0;
                            double descPct = l.TryGetProperty("iva", out var dE) && dE.TryGetDouble(out double dV) ? dV : 0.0;
                            subTotalBd += qty * prc * (1.0 - descPct / 100.0);
                        }
                    }
                }

                // clienteId carries the quote id, and titulo carries the cliente_id text, or
                // SIN_TITULO when it is empty. documentId and moduleId are fixed values. The total
                // is rounded with Math.Round's default to-even rule for midpoints.
                var payload = new
                {
                    documentId = 0L,
                    clienteId = presupuestoId,
                    titulo = string.IsNullOrEmpty(clienteId) ? "SIN_TITULO" : clienteId,
                    comments = formaPago,
                    ordenCompra = "",
                    moduleId = 3L,
                    total = Math.Round(subTotalBd, 2),
                    serie = direccion,
                    moneda = email,
                    tipoCambio = finalDto,
                    metodoPago = nombreCli,
                    formaPago = ciudad,
                    usoCfdi = codPost,
                    productos = lineasPayload
                };

                var bridgeFactory = _bridgeFactory;
                // The client is disposed when the method returns. The 150-second limit makes an
                // overrun surface as the TaskCanceledException handled below.
                using var http = bridgeFactory.Create();
                http.Timeout = TimeSpan.FromSeconds(150);
                var content = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
                HttpResponseMessage resp;
                string respText;
                try
                {
                    resp = await http.PostAsync("generarFacturaFromSalesBridge.php", content);
                    respText = await resp.Content.ReadAsStringAsync();
                }
                catch (TaskCanceledException tcEx) when (!HttpContext.RequestAborted.IsCancellationRequested)
                {
                    // The filter counts a cancellation as a timeout only while the incoming
                    // request is still live; a caller disconnect falls through to the outer catch.
                    // The reply asks the user to check for the invoice before retrying because the
                    // bridge may have created it even though no answer arrived.
                    _logger.LogError(tcEx, "Timeout PHP SDK (>3 min) generando factura");
                    return StatusCode(504, new { success = false, message = "El servidor ERP tardó demasiado en responder (>3 min). Verifica si la factura se creó en Sage antes de reintentar." });
                }

                // A non-success status is passed through unchanged, and the bridge's body is
                // dropped in favour of a generic message.
                if (!resp.IsSuccessStatusCode)
                    return StatusCode((int)resp.StatusCode, new { message = "Error interno al comunicar con servidor PHP SDK" });

                long bridgeNumDoc = 0;
                // Starts true, so only an explicit JSON false marks failure; a reply without a
                // success field does not fail on this flag alone.
                bool bridgeOk = true;
                string bridgeMsg = "";
                try
                {
                    var parsed = JsonSerializer.Deserialize<JsonElement>(respText);
                    foreach (var prop in parsed.EnumerateObject())
                    {
                        // The document number may arrive under any of four names, matched
                        // case-insensitively; if several appear, the last integer one in object
                        // order wins, and non-integer values are ignored.
                        if (prop.Name.Equals("n_documento", StringComparison.OrdinalIgnoreCase)
                            || prop.Name.Equals("invoice_num",  StringComparison.OrdinalIgnoreCase)
                            || prop.Name.Equals("bridge_num",   StringComparison.OrdinalIgnoreCase)
                            || prop.Name.Equals("bridge_num_doc", StringComparison.OrdinalIgnoreCase))
                        {
                            if (prop.Value.TryGetInt64(out long bn)) bridgeNumDoc = bn;
                        }
                        else if (prop.Name.Equals("success", StringComparison.OrdinalIgnoreCase))
                        {
                            if (prop.Value.ValueKind == JsonValueKind.False) bridgeOk = false;
                        }
                        else if (prop.Name.Equals("mensaje", StringComparison.OrdinalIgnoreCase)
                              || prop.Name.Equals("message", StringComparison.OrdinalIgnoreCase)
                              || prop.Name.Equals("error",   StringComparison.OrdinalIgnoreCase))
                        {
                            // Only string values are taken, and a later message field overwrites
                            // an earlier one.
                            if (prop.Value.ValueKind == JsonValueKind.String)
                                bridgeMsg = prop.Value.GetString() ?? "";
                        }
                    }
                }
                catch (Exception parseEx)
                {
                    // An empty body or a non-object reply throws inside the loop and is only
                    // logged; bridgeNumDoc stays 0, so the check below rejects the result.
                    _logger.LogWarning(parseEx, "[FacturasSDKController] No se pudo parsear respuesta PHP como JSON");
                }

                // Both conditions must hold for success: for example, {"success":true} without a
                // document number still returns 400.
                if (!bridgeOk || bridgeNumDoc <= 0)
                {
                    // The caller gets the text from LimpiarMensajeBridge, with a fallback wording,
                    // while the raw bridge message goes only to the log.
                    string msgLimpio = LimpiarMensajeBridge(bridgeMsg, "Respuesta del ERP sin resultado válido");
                    _logger.LogWarning("Fallo devuelto por PHP SDK para Presupuesto {Id} | Detalles: {Detalles}", presupuestoId, bridgeMsg);
                    return BadRequest(new { success=false, message=msgLimpio });
                }

                _logger.LogInformation("Factura B2B generada con éxito. Bridge NumDoc: {Num} para PresId: {PresId}", bridgeNumDoc, presupuestoId);
                // documentId here is the bridge's document number, not the 0 sent in the payload.
                return Ok(new { success = true, documentId = bridgeNumDoc, message = "Factura generada correctamente" });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Excepcion critica comunicando con Bridge");
                return StatusCode(500, new { message = "Error fatal en el generador de facturas" });
            }
        }
    }
}
