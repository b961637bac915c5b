/*
 * Handles a POST that turns one sales order into an invoice in the accounting system through the
 * bridge service, using one open SQL connection for every read and write in the request. The order
 * is read, any cancelled invoices linked to it are freed, access is checked and a named lock is
 * taken. Existing or recoverable documents are returned before anything new is created. The
 * product lines are parsed, validated and resolved to product ids, and trimmed to what is still
 * pending when a source document exists. Only after a "No Listo" reconciliation and the bridge
 * call is the resulting document stored back on the order with up to three attempts.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Options;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
        [HttpPost("facturar/{idPedido}")]
        public async Task<IActionResult> Facturar(int idPedido, ICotizacionPedidoService cotPedidoSvc)
        {
            // External clients are refused before any connection is opened, so they never reach
            // the database or the bridge.
            if (EsClienteExterno()) return Forbid();
            try
            {
                // The connection stays open for the whole request; the lock helper, the reads and
                // the final write all share it.
                using var conn = new SqlConnection(_connectionString);
                await conn.OpenAsync();
                // The lock helper takes the open connection and is disposed when the method exits,
                // on every return path including the early error responses.
                await using var candado = new CandadosSesion(conn, _logger);

                // The order row is read dynamically, so columns such as ClienteId, EstatusFactura,
                // DocumentIdFinal, ProductosJson and Titulo are only checked at run time.
                dynamic pedido = await LeerPedidoFacturaAsync(conn, idPedido);
                if (pedido == null) return NotFound(new { success = false, message = "Pedido no encontrado." });

                // Si había facturas canceladas ligadas, se liberan y se relee el pedido.
                if (await LiberarFacturasCanceladasAsync(conn, null, idPedido) > 0)
                    pedido = await LeerPedidoFacturaAsync(conn, idPedido);

                // Access is checked only after the reread, so the check always uses the latest
                // row, including any change made by the release above.
                if (!PuedeVerCliente(Convert.ToInt64(pedido.ClienteId)))
                    return Forbid();

                // This first status check runs before the lock is taken and turns a second click
                // quickly into a 400 without waiting on the lock.
                if (string.Equals((string)pedido.EstatusFactura, "Generando", StringComparison.OrdinalIgnoreCase))
                    return BadRequest(new { success = false, message = "Factura en curso en otra pestaña · intenta en unos minutos." });

                // Stays 0 when DocumentIdFinal is null or cannot be converted to a number, so only
                // a real positive id short-circuits.
                long documentIdExistente = 0;
                try
                {
                    if (pedido.DocumentIdFinal != null)
                        documentIdExistente = Convert.ToInt64(pedido.DocumentIdFinal);
                }
                catch { }
                // A positive linked document is reported as success with yaExistia set, so
                // repeated calls are idempotent and never create a second invoice.
                if (documentIdExistente > 0)
                    return Ok(new
                    {
                        success = true,
                        documentId = documentIdExistente,
                        yaExistia = true,
                        message = $"El pedido ya tiene factura (DocID {documentIdExistente})."
                    });

                // Candado del pedido mientras dura la facturación.
                var claveCandado = $"fac-pedido-{idPedido}";
                // The lock key is per order, for example "fac-pedido-42", so concurrent requests
                // for different orders do not block each other; a negative result from Anotar ends
                // the request with 409.
                if (candado.Anotar(claveCandado, await TomarCandadoAsync(conn, claveCandado)) < 0)
                    return StatusCode(409, new { success = false, message = "No se pudo tomar el candado del pedido; intenta en unos minutos." });

                // Status and linked document are read again after the lock is held, because
                // another request may have changed them between the first read and the lock.
                var estatusActual = CanonEstatusPedido(await LeerEstatusFacturaAsync(conn, idPedido));
                if (string.Equals(estatusActual, "Generando", StringComparison.Ordinal))
                    return BadRequest(new { success = false, message = "Factura en curso en otra pestaña · intenta en unos minutos." });

                var documentIdVinculado = await LeerDocumentIdFinalAsync(conn, idPedido);
                if (documentIdVinculado.HasValue && documentIdVinculado.Value > 0)
                    return Ok(new
                    {
                        success = true,
                        documentId = documentIdVinculado.Value,
                        yaExistia = true,
                        message = $"Factura ya vinculada al pedido (DocID {documentIdVinculado.Value})."
                    });

                // Kept as a long for the comparisons against the source document's
                // BusinessEntityID below.
                long clienteId = Convert.ToInt64(pedido.ClienteId);

                // Documento de un intento previo (o creado por el SDK legacy) que sirve de origen.
                long documentIdOrigen = (await LeerIntentoDocIdAsync(conn, idPedido)).GetValueOrDefault();
                // The document from an earlier attempt takes precedence; the legacy lookup runs
                // only when no attempt document id exists or it is zero or negative.
                if (documentIdOrigen <= 0)
                {
                    long docLegacy = await DocumentIdSdkLegacyValidoAsync(conn, idPedido, (string)pedido.ProductosJson, clienteId);
                    if (docLegacy > 0)
                    {
                        documentIdOrigen = docLegacy;
                        try
                        {
                            // Saving the legacy id lets the next retry find it through
                            // LeerIntentoDocIdAsync; a failure is only logged, because this
                            // request already holds the value.
                            await GuardarIntentoDocIdAsync(conn, idPedido, docLegacy);
                        }
                        catch (Exception exLegacy)
                        {
                            _logger.LogWarning(exLegacy, "No se pudo registrar el documento legacy del pedido {Pedido}", idPedido);
                        }
                    }
                }

                // A source document must still exist and belong to the same client, otherwise the
                // request stops with 409 instead of billing against it.
                if (documentIdOrigen > 0)
                {
                    var docOrigen = await LeerDocLorlerelAsync(conn, documentIdOrigen);
                    if (docOrigen == null)
                        return StatusCode(409, new { success = false, message = $"El documento {documentIdOrigen} ya no existe en LORLEREL." });
                    if (docOrigen.BusinessEntityID != clienteId)
                        return StatusCode(409, new { success = false, message = $"El documento {documentIdOrigen} pertenece a otro cliente." });
                    // Module 21 is the same module the new invoice is requested under, so a source
                    // document in that module is treated as the invoice itself: it is linked and
                    // returned instead of creating another.
                    if (docOrigen.ModuleID == 21)
                    {
                        try
                        {
                            // A failed link is only logged and the recovered document is still
                            // returned as success.
                            await VincularFacturaPedidoAsync(conn, idPedido, documentIdOrigen);
                        }
                        catch (Exception exVinculo)
                        {
                            _logger.LogWarning(exVinculo, "No se pudo vincular el pedido {Pedido} al documento {Doc}", idPedido, documentIdOrigen);
                        }
                        return Ok(new
                        {
                            success = true,
                            documentId = documentIdOrigen,
                            yaExistia = true,
                            message = $"Factura recuperada (DocID {documentIdOrigen})."
                        });
                    }
                    // Any other module is acceptable as a source unless the type lookup for that
                    // module returns 2, which is refused with 409.
                    if (await TipoDocumentoModuloAsync(conn, docOrigen.ModuleID.GetValueOrDefault(), null) == 2)
                        return StatusCode(409, new { success = false, message = $"El documento {documentIdOrigen} es de otro tipo y no puede usarse como origen de la factura." });
                }

                // Productos del pedido: arreglo plano u objeto { items, facturadoExpress, ordenCompra }.
                string productosJson = (string)pedido.ProductosJson ?? "[]";
                // Products come either as a plain array of lines or as an object holding items,
                // facturadoExpress and ordenCompra; any other JSON kind leaves the list empty and
                // is rejected below.
                var lineas = new List<JsonElement>();
                bool yaFacturadoExpress = false;
                string ordenCompra = "";
                try
                {
                    // A null ProductosJson column was replaced with "[]" above, so a missing value
                    // parses as an empty array rather than throwing.
                    var raiz = JsonSerializer.Deserialize<JsonElement>(productosJson);
                    if (raiz.ValueKind == JsonValueKind.Array)
                    {
                        foreach (var item in raiz.EnumerateArray())
                            lineas.Add(item);
                    }
                    else if (raiz.ValueKind == JsonValueKind.Object)
                    {
                        if (raiz.TryGetProperty("items", out var itemsEl) && itemsEl.ValueKind == JsonValueKind.Array)
                        {
                            foreach (var item in itemsEl.EnumerateArray())
                                lineas.Add(item);
                        }
                        // Only a JSON true sets the flag; a string such as "true" or any other
                        // value is ignored.
                        if (raiz.TryGetProperty("facturadoExpress", out var expressEl) && expressEl.ValueKind == JsonValueKind.True)
                            yaFacturadoExpress = true;
                        if (raiz.TryGetProperty("ordenCompra", out var ordenEl) && ordenEl.ValueKind == JsonValueKind.String)
                            ordenCompra = ordenEl.GetString() ?? "";
                    }
                }
                catch (Exception exJson)
                {
                    _logger.LogWarning(exJson, "JSON de productos inválido en el pedido {Pedido}", idPedido);
                    // Malformed JSON is logged and answered with 400 before any product lookup or
                    // bridge call.
                    return BadRequest(new { success = false, message = "Los productos del pedido no tienen un formato válido." });
                }

                // An order already marked facturadoExpress is refused; the JSON written at the end
                // of a successful run sets this flag.
                if (yaFacturadoExpress)
                    return BadRequest(new { success = false, message = "El pedido ya fue facturado." });
                if (lineas.Count == 0)
                    return BadRequest(new { success = false, message = "El pedido no tiene productos para facturar." });

                // Each field is looked up under several alternative property names, so lines
                // written with different casing or naming conventions map to the same shape.
                List<ProductoPedidoRobot> piezasRobot = new();
                foreach (var linea in lineas)
                {
                    piezasRobot.Add(new ProductoPedidoRobot
                    {
                        Codigo = PropString(linea, "codigo", "Codigo", "clave", "Clave"),
                        Descripcion = PropString(linea, "descripcion", "Descripcion", "nombre", "Nombre"),
                        Cantidad = PropDecimal(linea, "cantidad", "Cantidad", "qty"),
                        PrecioUnitario = PropDecimal(linea, "precioUnitario", "PrecioUnitario", "precio", "Precio", "precioLista"),
                        Descuento = PropDecimal(linea, "descuento", "Descuento", "descuentoPct"),
                        Comentario = PropString(linea, "comentario", "Comentario")
                    });
                }

                // Fails when every line lacks a code; lines with a blank code among valid ones are
                // handled by the loops that follow.
                if (piezasRobot.Count == 0 || piezasRobot.All(p => string.IsNullOrEmpty(p.Codigo)))
                    return BadRequest(new { success = false, message = "Ningún renglón del pedido tiene código de producto." });

                // The row counter advances before blank-code rows are skipped, so the numbers in
                // the messages match each line's position in the order, starting at 1.
                int renglon = 0;
                foreach (var p in piezasRobot)
                {
                    renglon++;
                    if (string.IsNullOrWhiteSpace(p.Codigo)) continue;
                    // Quantity and price must both be strictly positive; a zero price is rejected
                    // just like a negative one.
                    if (p.Cantidad <= 0)
                        return BadRequest(new { success = false, message = $"Renglón {renglon} ({p.Codigo}): la cantidad {p.Cantidad} no es válida." });
                    if (p.PrecioUnitario <= 0)
                        return BadRequest(new { success = false, message = $"Renglón {renglon} ({p.Codigo}): el precio {p.PrecioUnitario} no es válido." });
                    // Discount is a percentage with inclusive bounds, so 0 and 100 pass while
                    // 100.5 is rejected.
                    if (p.Descuento < 0 || p.Descuento > 100)
                        return BadRequest(new { success = false, message = $"Renglón {renglon} ({p.Codigo}): el descuento {p.Descuento} debe estar entre 0 y 100." });
                }

                var productosPayload = new List<object>();
                var sinProducto = new List<string>();
                var solicitadoPorProducto = new Dictionary<long, decimal>();
                var resueltos = new List<(ProductoPedidoRobot Linea, long ProductoId)>();
                foreach (var p in piezasRobot)
                {
                    // Any blank-code line rejects the whole order here, showing its description or
                    // "(sin descripción)"; the validation loop only skipped it.
                    if (string.IsNullOrWhiteSpace(p.Codigo))
                        return BadRequest(new
                        {
                            success = false,
                            message = "Hay un renglón sin código de producto: " + (string.IsNullOrWhiteSpace(p.Descripcion) ? "(sin descripción)" : p.Descripcion) + "."
                        });
                    // Codes not found are collected rather than failing immediately, so the final
                    // message can list all missing products at once.
                    var productoId = await BuscarProductoIdAsync(conn, p.Codigo);
                    if (productoId.HasValue)
                        resueltos.Add((p, productoId.Value));
                    else
                        sinProducto.Add(p.Codigo);
                }

                if (resueltos.Count == 0)
                    return BadRequest(new { success = false, message = "Ningún producto del pedido existe en LORLEREL." });

                // Con documento de origen sólo se factura lo que sigue pendiente.
                bool parcial = false;
                string detalleParcial = "";
                // Without a source document every resolved line is billed at its full ordered
                // quantity.
                decimal[] cantidades = resueltos.Select(x => x.Linea.Cantidad).ToArray();
                if (documentIdOrigen > 0)
                {
                    // The helper returns one quantity per resolved line in the same order, plus a
                    // flag when any was reduced; for example 10 ordered with 6 already on the
                    // source document gives 4 and parcial true.
                    var yaFacturado = (await LeerCantidadesDocumentoAsync(conn, documentIdOrigen)).ToDictionary(x => x.Item1, x => x.Item2);
                    (cantidades, parcial) = CalcularPendientesPorFacturar(resueltos.Select(x => (x.ProductoId, x.Linea.Cantidad)).ToList(), yaFacturado);
                    if (parcial)
                    {
                        var ajustes = new List<string>();
                        for (int i = 0; i < resueltos.Count; i++)
                        {
                            // Only reduced lines are listed; in that example the text reads "ABC:
                            // 4 de 10", with up to two decimals.
                            if (cantidades[i] < resueltos[i].Linea.Cantidad)
                                ajustes.Add($"{resueltos[i].Linea.Codigo}: {cantidades[i]:0.##} de {resueltos[i].Linea.Cantidad:0.##}");
                        }
                        detalleParcial = "Facturación parcial (" + string.Join(", ", ajustes) + ").";
                        // The note is cut to 500 characters plus an ellipsis, so a long list of
                        // adjustments stays bounded.
                        if (detalleParcial.Length > 500)
                            detalleParcial = detalleParcial.Substring(0, 500) + "…";
                    }
                }

                for (int i = 0; i < resueltos.Count; i++)
                {
                    // Lines with nothing pending are left out of the request but still count
                    // toward the requested totals check.
                    if (cantidades[i] <= 0) continue;
                    var linea = resueltos[i].Linea;
                    var productoId = resueltos[i].ProductoId;
                    // Quantities are summed per product id, so two lines of the same product with
                    // 3 and 2 pending become 5; this total is what the orphan search matches
                    // against.
                    solicitadoPorProducto[productoId] = (solicitadoPorProducto.TryGetValue(productoId, out var acumulado) ? acumulado : 0m) + cantidades[i];
                    productosPayload.Add(new
                    {
                        productoId,
                        clave = linea.Codigo,
                        descripcion = linea.Descripcion,
                        cantidad = cantidades[i],
                        precio = linea.PrecioUnitario,
                        descuento = linea.Descuento,
                        comentario = linea.Comentario
                    });
                }

                // With nothing pending the request stops with 409 before the missing-products
                // check runs.
                if (productosPayload.Count == 0)
                    return StatusCode(409, new { success = false, message = "No quedan cantidades pendientes por facturar en el pedido." });
                // Duplicate codes in the missing list are shown once.
                if (sinProducto.Count > 0)
                    return BadRequest(new
                    {
                        success = false,
                        message = "Productos sin alta en LORLEREL: " + string.Join(", ", sinProducto.Distinct()) + ". Dalos de alta antes de facturar."
                    });

                // "No Listo": se concilia contra documentos huérfanos antes de reintentar.
                bool intentoListo = await IntentoListoAsync(conn);
                if (intentoListo)
                {
                    var intento = await LeerIntentoFacturaAsync(conn, idPedido);
                    // Reconciliation needs both the "No Listo" state and a value in the attempt's
                    // second field, which is passed as the search bound.
                    if (intento.Item1 == "No Listo" && intento.Item2.HasValue)
                    {
                        var huerfanos = await BuscarDocsHuerfanosAsync(
                            conn, clienteId, 21, intento.Item2.Value, solicitadoPorProducto, documentIdOrigen);
                        // Exactly one orphan document matching client, module 21 and the requested
                        // quantities is adopted as this order's invoice and returned without
                        // calling the bridge.
                        if (huerfanos.Count == 1)
                        {
                            await VincularFacturaPedidoAsync(conn, idPedido, huerfanos[0]);
                            // A failed totals rollup on the adopted document is ignored, so the
                            // success answer still goes out.
                            try { await RollupTotalesFacturaAsync(conn, huerfanos[0]); } catch { }
                            _logger.LogWarning("No Listo conciliado: pedido {P} vinculado al DocID {Doc}", idPedido, huerfanos[0]);
                            return Ok(new
                            {
                                success = true,
                                documentId = huerfanos[0],
                                yaExistia = true,
                                recuperado = true,
                                message = $"Factura conciliada tras No Listo (DocID {huerfanos[0]})."
                            });
                        }
                        // Several candidates cannot be told apart, so the request stops with 409
                        // and requiereReconciliacion instead of picking one.
                        if (huerfanos.Count > 1)
                            return StatusCode(409, new
                            {
                                success = false,
                                requiereReconciliacion = true,
                                message = "Hay varios documentos huérfanos (" + string.Join(", ", huerfanos) + "); conciliación automática omitida."
                            });
                        // With no orphan found the stale attempt is cleared before a fresh one is
                        // marked.
                        await LimpiarIntentoAsync(conn, idPedido);
                    }
                    // The attempt is marked before the bridge is called, so the mark exists even
                    // if the call never returns.
                    await MarcarIntentoFacturaAsync(conn, idPedido);
                }

                // sourceDocumentId is 0 when there is no source document; serie is always sent
                // empty and titulo falls back to "".
                var solicitud = new
                {
                    sourceDocumentId = documentIdOrigen,
                    clienteId = (int)pedido.ClienteId,
                    moduleId = 21,
                    serie = "",
                    titulo = (string)pedido.Titulo ?? "",
                    ordenCompra,
                    productos = productosPayload
                };

                // The client is disposed at the end of the method; the three-minute timeout bounds
                // the wait, and exceeding it reaches the outer catch.
                using var clientHttp = _bridgeFactory.Create();
                clientHttp.Timeout = TimeSpan.FromMinutes(3);
                var contenido = new StringContent(JsonSerializer.Serialize(solicitud), Encoding.UTF8, "application/json");
                using var gResp = await clientHttp.PostAsync("/api/lorlerel/Ipc/generar-factura-cedi-cedi", contenido);
                var gBody = await gResp.Content.ReadAsStringAsync();

                // A rejected request keeps the bridge's HTTP status, and the body text is shown
                // only through MensajeBridgeSeguro with the given fallback messages.
                if (!gResp.IsSuccessStatusCode)
                    return StatusCode((int)gResp.StatusCode, new
                    {
                        success = false,
                        message = MensajeBridgeSeguro(gBody, "No se pudo facturar el pedido", "El endpoint de facturación rechazó la solicitud.")
                    });

                long docIdFactura = 0;
                string folio = "";
                bool traeGuardado = false;
                bool guardadoOk = false;
                string mensajeBridge = "";
                try
                {
                    // Property names are matched case-insensitively, and a name that appears more
                    // than once keeps the last value read.
                    var jDoc = JsonSerializer.Deserialize<JsonElement>(gBody);
                    foreach (var prop in jDoc.EnumerateObject())
                    {
                        if (prop.Name.Equals("docId", StringComparison.OrdinalIgnoreCase)
                            || prop.Name.Equals("documentId", StringComparison.OrdinalIgnoreCase)
                            || prop.Name.Equals("ctpDocId", StringComparison.OrdinalIgnoreCase))
                        {
                            // Only a JSON number fits TryGetInt64; a numeric string leaves
                            // docIdFactura at 0, which leads to the 502 answer below.
                            if (prop.Value.TryGetInt64(out var docLeido))
                                docIdFactura = docLeido;
                        }
                        else if (prop.Name.Equals("folio", StringComparison.OrdinalIgnoreCase))
                        {
                            folio = prop.Value.ValueKind == JsonValueKind.String ? prop.Value.GetString() ?? "" : prop.Value.ToString();
                        }
                        else if (prop.Name.Equals("guardadoOk", StringComparison.OrdinalIgnoreCase))
                        {
                            traeGuardado = true;
                            guardadoOk = prop.Value.ValueKind == JsonValueKind.True;
                        }
                        else if (prop.Name.Equals("mensaje", StringComparison.OrdinalIgnoreCase)
                            || prop.Name.Equals("message", StringComparison.OrdinalIgnoreCase))
                        {
                            mensajeBridge = prop.Value.ValueKind == JsonValueKind.String ? prop.Value.GetString() ?? "" : prop.Value.ToString();
                        }
                    }
                }
                catch (Exception exPars)
                {
                    // A parse failure is only logged; the values read so far, or their defaults,
                    // decide the outcome below.
                    _logger.LogWarning(exPars, "Fallo al parsear respuesta del bridge para el pedido {Pedido}", idPedido);
                }

                // A missing document id always fails; a present id fails only when the bridge
                // explicitly sent guardadoOk as anything but true, while an absent guardadoOk does
                // not block success.
                if (docIdFactura <= 0 || (traeGuardado && !guardadoOk))
                {
                    _logger.LogWarning("Bridge sin factura confirmada · pedido={Pedido} docId={Doc} guardadoOk={Guardado} mensaje={Mensaje}",
                        idPedido, docIdFactura, guardadoOk, mensajeBridge);
                    // The attempt is cleared only when the bridge explicitly reported the save
                    // failed; with a missing id and no guardadoOk the attempt stays for later
                    // reconciliation.
                    if (intentoListo && traeGuardado && !guardadoOk)
                        await LimpiarIntentoAsync(conn, idPedido);
                    // The bridge text is added to the message only when EsMensajeNegocioSeguro
                    // accepts it; otherwise the response says there was no connector detail.
                    var detalle = EsMensajeNegocioSeguro(mensajeBridge) ? mensajeBridge.Trim() : "";
                    return StatusCode(502, new
                    {
                        success = false,
                        message = "LORLEREL no confirmó que la factura quedara guardada"
                            + (string.IsNullOrWhiteSpace(detalle) ? " (sin detalle del conector)" : ": " + detalle)
                            + ". Revisa en LORLEREL antes de reintentar."
                    });
                }

                // docIdFactura is always positive here, because zero or negative values returned
                // 502 above.
                if (docIdFactura > 0)
                {
                    try
                    {
                        // A failed mirror sync is only logged, but the totals rollup that follows
                        // is not wrapped, so its failure reaches the outer catch and returns 500
                        // after the invoice was created.
                        await SincronizarDocLorlerelAsync(conn, docIdFactura);
                    }
                    catch (Exception exEspejo)
                    {
                        _logger.LogWarning(exEspejo, "[CTPGEN-ESPEJO] No se pudo sincronizar el documento {Doc} del pedido {P}", docIdFactura, idPedido);
                    }
                    await RollupTotalesFacturaAsync(conn, docIdFactura);
                }

                // The order's products are rewritten in object form with facturadoExpress true and
                // the new document id; the parser above reads this shape back, so the flag blocks
                // a second run.
                var productosJsonFinal = JsonSerializer.Serialize(new
                {
                    items = lineas.Select(i => JsonSerializer.Deserialize<object>(i.GetRawText())).ToList(),
                    facturadoExpress = true,
                    ordenCompra,
                    docIdFactura
                });

                // La factura ya existe en LORLEREL: se reintenta guardar el vínculo con el pedido.
                bool vinculado = false;
                Exception? errorVinculo = null;
                // At most three attempts, waiting 500 ms after each of the first two failures, so
                // at most one second of waiting in total.
                for (int reintento = 0; reintento < 3 && !vinculado; reintento++)
                {
                    try
                    {
                        // The status passed is "Parcial" when quantities were reduced and empty
                        // otherwise; intentoListo tells the save whether attempt tracking is
                        // active.
                        await GuardarFacturaPedidoAsync(conn, idPedido, docIdFactura, productosJsonFinal, parcial ? "Parcial" : "", intentoListo);
                        vinculado = true;
                    }
                    catch (Exception exGuardar)
                    {
                        errorVinculo = exGuardar;
                        if (reintento < 2)
                            await Task.Delay(500);
                    }
                }

                // After three failures the invoice exists but is not linked, so the response
                // carries the document id and requiereReconciliacion for a manual link.
                if (!vinculado)
                {
                    _logger.LogError(errorVinculo, "Pedido {Pedido}: la factura {Doc} no quedó vinculada tras 3 intentos", idPedido, docIdFactura);
                    return StatusCode(500, new
                    {
                        success = false,
                        requiereReconciliacion = true,
                        documentId = docIdFactura,
                        message = $"La factura {docIdFactura} se creó en LORLEREL pero no quedó vinculada al pedido {idPedido}. "
                            + "Vincula el DocID " + docIdFactura.ToString() + " manualmente."
                    });
                }

                // Licences are marked only after the link is saved, using the new document id and
                // the folio read from the bridge.
                await cotPedidoSvc.MarcarLicenciasFacturadasAsync(idPedido, docIdFactura, folio);

                // For a partial invoice the message is the adjustment note built earlier instead
                // of the generic text.
                return Ok(new
                {
                    success = true,
                    documentId = docIdFactura,
                    folio,
                    parcial,
                    message = parcial ? detalleParcial : "Factura generada en LORLEREL."
                });
            }
            catch (Exception exGenerar)
            {
                _logger.LogError(exGenerar, "Error descargando respuesta de Gateway Bridge para pedido {Pedido}", idPedido);
                // Timeouts and HTTP failures get 504 with resultadoIncierto, because the document
                // may have been saved even though no answer arrived.
                if (exGenerar is TaskCanceledException || exGenerar is TimeoutException || exGenerar is HttpRequestException)
                    return StatusCode(504, new
                    {
                        success = false,
                        resultadoIncierto = true,
                        message = "El tiempo de respuesta de LORLEREL se agotó. Verificando si el documento quedó guardado en segundo plano... intenta consultar histórico en unos segundos."
                    });
                // Every other exception, including database errors, gets a generic 500 without the
                // exception details.
                return StatusCode(500, new { success = false, message = "Falla el servidor o cae la conexion de red hacia el Gateway." });
            }
        }
    }
}
