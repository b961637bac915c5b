/*
 * Invoices one incoming purchase-order record and reports the outcome in a BuzonResultadoFactura
 * instead of throwing. While holding a per-record lock on `conn`, it reloads the record and checks
 * its state, currency and earlier invoices. It then works out how much of each CFDI line to bill
 * against the remaining balances, and checks products, VAT rates and (unless the caller confirms
 * them) catalogue prices. It posts a JSON payload to the branch billing endpoint. Only when the
 * response carries success and a document id does it record balances, status, product links and
 * equivalences in one transaction on a second connection. The lock is released in `finally` on
 * every path.
 */
using System.Text;
using System.Text.Json;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>
    /// Orquestador de la bandeja «OC por Correo».
    /// </summary>
    public partial class BuzonOCService : IBuzonOCService
    {
        /// <inheritdoc />
        public async Task<BuzonResultadoFactura> FacturarAsync(int idEntrante, IReadOnlyDictionary<int, decimal> cantidadPorLinea, IReadOnlyDictionary<int, string> descripcionPorLinea, IReadOnlyDictionary<int, int> productoPorLinea, bool confirmarPrecios, string usuario, BuzonCfdi cfdi, int? taxTypeId = null)
        {
            // Every early exit returns this object with Error set; Ok is set to true only at the
            // very end, after the transaction commits.
            var resultado = new BuzonResultadoFactura();
            var cadena = _conexiones.GetConexionIBC();
            await using var conn = new SqlConnection(cadena);
            await conn.OpenAsync();
            // The key contains only the record id, so concurrent requests for the same record
            // contend for the lock while requests for different records do not.
            var llaveLock = "BuzonOC|" + idEntrante.ToString();
            // A negative return counts as "not acquired". This return sits before the `try`, so no
            // release is attempted for a lock that was never taken.
            if (await conn.TrySpIdempotenciaLockAsync(llaveLock) < 0)
            {
                resultado.Error = "OCBZ0007: Esta OC está siendo facturada por otro usuario; refresque en unos segundos.";
                return resultado;
            }

            try
            {
                (string? Estatus, int? ClienteId, string? OrdenCompra, string? Moneda, decimal? Total, decimal? TasaIva, long? Referencia) ent = await conn.GetSpParticularPorIdAsync(idEntrante);
                // A null status from the first read is taken to mean the record has no CFDI XML
                // yet.
                if (ent.Estatus is null) { resultado.Error = "OCBZ0008: La OC no tiene el XML del CFDI; sincronice primero."; return resultado; }
                // The record is refreshed and its status read again, so the state check below uses
                // the current value; if the second read returns null, the first read's status is
                // kept.
                await ActualizarEntranteAsync(conn, idEntrante);
                var estatusActual = await conn.GetSpUSLNuevoXmlPorRegistroAsync(idEntrante);
                ent.Estatus = estatusActual ?? ent.Estatus;
                // Only "Pendiente" and "Parcial" may go on; "Facturada" gets its own message and
                // any other status gets a generic one.
                if (ent.Estatus != "Pendiente" && ent.Estatus != "Parcial")
                {
                    resultado.Error = ent.Estatus == "Facturada"
                        ? "OCBZ0030: Esta OC ya se facturó totalmente.::_OCBZ0031::"
                        : "La OC no está en un estado que permita facturarla.";
                    return resultado;
                }

                if (!ent.ClienteId.HasValue) { resultado.Error = "OCBZ0028: La OC no quedó ligada a un cliente; entréguela a facturar."; return resultado; }

                // A missing currency defaults to MXN, and the comparison ignores case and
                // surrounding spaces, e.g. " mn " becomes "MN" and is accepted. The payload always
                // sends "MXN" with exchange rate 1.0.
                var moneda = (ent.Moneda ?? "MXN").Trim().ToUpperInvariant();
                if (moneda != "MXN" && moneda != "MN" && moneda != "PESOS")
                {
                    resultado.Error = "OCBZ0040: Moneda «" + moneda + "» no soportada.";
                    return resultado;
                }

                // `extras` gates every step that uses the Bz tables: the duplicate-mail check, the
                // total update, the RevertirMarcaAsync calls and the flag passed to the status
                // update.
                var extras = await conn.TablaExisteBzAsync(null);
                if (extras)
                {
                    var (idCorreo, totalCorreo) = await conn.GetBzCorreoPorRegistroAsync(idEntrante);
                    // The search for an invoice already issued for this mail runs only when both
                    // the mail id and its total are known. A match returns the existing id and
                    // folio so the caller can link to it. Otherwise BzIngerirIdAsync runs before
                    // processing continues.
                    if (idCorreo.HasValue && totalCorreo.HasValue)
                    {
                        var hecha = await BuscarFacturaPorCorreoAsync(conn, ent.ClienteId.Value, idCorreo.Value, totalCorreo.Value);
                        if (hecha is not null)
                        {
                            var (idFactura, folioFactura) = hecha.Value;
                            resultado.FacturaExistenteId = idFactura;
                            resultado.FacturaExistenteFolio = folioFactura;
                            resultado.Error = "OCBZ0011: Este correo ya fue facturado → Factura " + (folioFactura ?? "#" + idFactura) + ".";
                            return resultado;
                        }
                        await conn.BzIngerirIdAsync(idEntrante);
                    }
                }

                // The CFDI lines are the source of line numbers, descriptions, unit prices and
                // amounts; an empty list is rejected.
                List<(int Linea, string Descripcion, decimal Cantidad, decimal PrecioUnitario, decimal Importe, string NoIdentificacion)> pares = (await conn.GetBzLineasCfdiAsync(idEntrante)).ToList();
                if (pares.Count == 0) { resultado.Error = "OCBZ0032: El XML del CFDI no contiene líneas a facturar.::_OCBZ0033::"; return resultado; }

                // Balances are keyed by line number, so ToDictionary throws on a duplicate line. A
                // line with no balance row counts as fully pending at its CFDI quantity.
                var saldos = (await conn.GetBzSaldosAsync(idEntrante, null)).ToDictionary(s => s.Linea, s => s.Saldo);

                // True when any line's balance is below its CFDI quantity, meaning some of it was
                // billed before; this forces `esTotal` to false.
                var esSegundaOMas = pares.Any(l => saldos.TryGetValue(l.Linea, out var s) && s < l.Cantidad);
                var cantidadAhora = new Dictionary<int, decimal>();
                foreach (var (linea, _, cantCfdi, _, _, _) in pares)
                {
                    // The caller's quantity wins when given; otherwise the whole pending amount is
                    // billed. For example, with CFDI quantity 10 and balance 4: no input bills 4,
                    // 4.0000004 rounds to 4 and passes, and 5 exceeds 4 + 0.000001 and aborts the
                    // whole request.
                    var pendiente = saldos.TryGetValue(linea, out var p) ? p : cantCfdi;
                    var cant = (cantidadPorLinea is not null && cantidadPorLinea.TryGetValue(linea, out var qi))
                               ? qi : pendiente;
                    cant = Math.Round(cant, 6);
                    if (cant <= 0)
                    {
                        resultado.Error = "OCBZ0036: La cantidad de la línea " + linea + " debe ser mayor a cero.";
                        return resultado;
                    }
                    if (cant > pendiente + 0.000001m)
                    {
                        resultado.Error = $"OCBZ0037: La cantidad de la línea {linea} ({cant:0.######}) excede lo pendiente ({pendiente:0.######}).";
                        return resultado;
                    }
                    if (cant > 0) cantidadAhora[linea] = cant;
                }
                if (cantidadAhora.Count == 0) { resultado.Error = "OCBZ0038: No hay líneas con cantidad pendiente por facturar.::_OCBZ0039::"; return resultado; }

                // `esTotal` holds only on a first invoicing in which every line is billed at its
                // full CFDI quantity. It is used only for the total-mismatch warning after commit.
                var esTotal = !esSegundaOMas && pares.All(l => cantidadAhora.TryGetValue(l.Linea, out var u) && u >= l.Cantidad - 0.000001m);
                // A non-blank caller description replaces the XML one after trimming. Amounts are
                // prorated to the billed quantity: an amount of 150.00 for quantity 3, billed at
                // 2, gives round(150 × 2 / 3, 2) = 100.00. A line with CFDI quantity 0 keeps its
                // original amount.
                var aFacturar = pares.Where(l => cantidadAhora.ContainsKey(l.Linea))
                    .Select(l => (
                        l.Linea,
                        Descripcion: descripcionPorLinea is not null && descripcionPorLinea.TryGetValue(l.Linea, out var d) && !string.IsNullOrWhiteSpace(d) ? d.Trim() : l.Descripcion,
                        Cantidad: cantidadAhora[l.Linea],
                        l.PrecioUnitario,
                        Importe: l.Cantidad == 0 ? l.Importe : Math.Round(l.Importe * cantidadAhora[l.Linea] / l.Cantidad, 2),
                        l.NoIdentificacion))
                    .ToList();

                // Unlike the two optional dictionaries, `productoPorLinea` is used without a null
                // check, and every line being billed must have a product chosen in it.
                var sinProducto = aFacturar.Where(l => !productoPorLinea.ContainsKey(l.Linea)).Select(l => l.Linea).ToList();
                if (sinProducto.Count > 0) { resultado.Error = "OCBZ0034: Líneas sin producto: " + string.Join(", ", sinProducto) + "."; return resultado; }

                // Rejects any billed line with a zero quantity or a zero unit price from the XML.
                if (aFacturar.Any(l => l.Cantidad == 0 || l.PrecioUnitario == 0))
                { resultado.Error = "OCBZ0035: Datos inválidos en el XML de las líneas."; return resultado; }

                // Several lines may share a product, so ids are made distinct before the lookup.
                // Ids the lookup does not return are invalid, and the error names every line that
                // uses one.
                var prodIds = aFacturar.Select(l => productoPorLinea[l.Linea]).Distinct().ToArray();
                var prods = (await conn.GetSpSaicILLPorIdsAsync(prodIds)).ToDictionary(p => p.ProductID);
                var invalidos = prodIds.Where(id => !prods.ContainsKey(id)).ToList();
                if (invalidos.Count > 0)
                {
                    var lineasIn = aFacturar.Where(l => invalidos.Contains(productoPorLinea[l.Linea])).Select(l => l.Linea).Distinct().ToList();
                    resultado.Error = "OCBZ0012: Producto inválido en " + string.Join(", ", lineasIn) + "; eligió un producto vigente.";
                    return resultado;
                }

                // Runs only when the voucher carries a VAT rate. Each product's TaxPerc is put on
                // a percent scale: above 1 it is taken as is, otherwise it is multiplied by 100,
                // so 0.16 and 16 both become 16. A zero or missing rate skips the product, and a
                // gap over 0.01 aborts.
                if (ent.TasaIva is { } tasaComprobante)
                {
                    foreach (var p in prods.Values)
                    {
                        decimal? tasaIvaProd;
                        if (p.TaxPerc is { } tpRaw && tpRaw > 0m)
                            tasaIvaProd = tpRaw > 1m ? tpRaw : tpRaw * 100m;
                        else tasaIvaProd = null;
                        if (tasaIvaProd is { } tasaIva && Math.Abs(tasaIva - tasaComprobante) > 0.01m)
                        {
                            resultado.Error = $"OCBZ0017: El producto «{p.ProductName}» tiene IVA {tasaIva:0.##}% pero el comprobante trae IVA {tasaComprobante:0.##}%.";
                            return resultado;
                        }
                    }
                }

                // Skipped when the caller confirms prices. Each line is compared with the
                // customer's catalogue price; a missing or zero catalogue price skips the line. An
                // XML price of 112 against 100 gives 0.12 > 0.10 and is flagged at 12.0%. All
                // flagged lines are collected before returning, and PrecioSospechoso lets the
                // caller resubmit with `confirmarPrecios`.
                if (!confirmarPrecios)
                {
                    var precios = (await conn.GetSpEmpresaMostradorPreciosPorLineasAsync(ent.ClienteId, prodIds))
                        .ToDictionary(x => x.Item1, x => x.Item2);
                    foreach (var l in aFacturar)
                    {
                        if (!precios.TryGetValue(productoPorLinea[l.Linea], out var precioCatalogo) || precioCatalogo == 0m) continue;
                        var deltaRel = Math.Abs(l.PrecioUnitario - precioCatalogo) / precioCatalogo;
                        if (deltaRel > 0.10m)
                            resultado.PreciosAviso.Add(new BuzonPrecioAviso { Linea = l.Linea, Descripcion = Preview(l.Descripcion, 60), Precio = l.PrecioUnitario, Pactado = precioCatalogo, DiferenciaPct = Math.Round(deltaRel * 100m, 1) });
                    }
                    if (resultado.PreciosAviso.Count > 0)
                    {
                        resultado.PrecioSospechoso = true;
                        resultado.Error = "OCBZ0019: Precios fuera de lo pactado: " + string.Join(", ", resultado.PreciosAviso.Select(a => $"línea {a.Linea} viene ${a.Precio:N2} contra ${a.Pactado:N2} ({a.DiferenciaPct:0.#}%)")) + ". Confirme los precios si así es correcto.";
                        return resultado;
                    }
                }

                // CFDI data from the caller takes precedence; only when it is null are the
                // customer's stored values loaded. Either way they pass BuzonCfdiValidador before
                // use.
                if (cfdi is null)
                    cfdi = await ObtenerCfdiClienteAsync(conn, ent.ClienteId.Value);

                var errForma = BuzonCfdiValidador.Validar(cfdi.Metodo, cfdi.Forma, cfdi.Uso);
                if (errForma is not null) { resultado.Error = errForma; return resultado; }
                // From the resolved tuple: Item3 is an error text that aborts, Item2 is stored in
                // the result, and Item1 is the tax id sent on every product line.
                var imp = await conn.ResolverImpuestoAsync(ent.ClienteId.Value, ent.TasaIva, taxTypeId);
                if (imp.Item3 is not null) { resultado.Error = imp.Item3; return resultado; }
                resultado.Impuesto = imp.Item2;

                // A second duplicate guard: an invoice for the same customer and purchase-order
                // number, excluding this record, blocks billing. The guard runs only when the
                // order number is not blank.
                if (!string.IsNullOrWhiteSpace(ent.OrdenCompra))
                {
                    var (idFacturaOc, folioOc) = await conn.GetFacturaPorOrdenCompraAsync(ent.ClienteId, 21, ent.OrdenCompra, idEntrante);
                    if (idFacturaOc > 0L)
                    {
                        resultado.FacturaExistenteId = idFacturaOc;
                        resultado.FacturaExistenteFolio = folioOc;
                        resultado.Error = $"Ya existe la factura {folioOc ?? "#" + idFacturaOc} para la orden de compra {ent.OrdenCompra}.";
                        return resultado;
                    }
                }

                // Property names are serialized exactly as written in this anonymous object.
                // Quantities and prices are converted from decimal to double for the JSON. Payment
                // method and CFDI use are trimmed and upper-cased, while payment form is only
                // trimmed.
                var payload = new
                {
                    documentId = 0L,
                    clienteId = (long)ent.ClienteId.Value,
                    titulo = "OC por Correo",
                    comments = "",
                    ordenCompra = ent.OrdenCompra ?? "",
                    moduleId = 21,
                    serie = "",
                    moneda = "MXN",
                    tipoCambio = 1.0,
                    metodoPago = cfdi.Metodo.Trim().ToUpperInvariant(),
                    formaPago = cfdi.Forma.Trim(),
                    usoCfdi = cfdi.Uso.Trim().ToUpperInvariant(),
                    cfdiExplicito = true,
                    productos = aFacturar.Select(l => new
                    {
                        productId = (long)productoPorLinea[l.Linea],
                        cantidad = (double)l.Cantidad,
                        precio = (double)l.PrecioUnitario,
                        descripcion = l.Descripcion,
                        precioIncluyeImpuestos = false,
                        descuento = 0.0,
                        noIdentificacion = l.NoIdentificacion,
                        impuestoId = imp.Item1
                    }).ToList()
                };

                // The stored total is the sum of the prorated amounts, rounded to 2 decimals, and
                // is written before the service call.
                if (extras)
                    await conn.ActualizarTotalBzAsync(idEntrante, Math.Round(aFacturar.Sum(l => l.Importe), 2));

                HttpResponseMessage respuesta;
                string cuerpo;
                try
                {
                    // The body is read in full before the status check so that it can be logged on
                    // rejection.
                    using var http = _sucursalHttp.Create(TimeSpan.FromSeconds(60));
                    using var contenido = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
                    respuesta = await http.PostAsync("api/documentos/facturar", contenido);
                    cuerpo = await respuesta.Content.ReadAsStringAsync();
                }
                catch (TaskCanceledException)
                {
                    // Unlike a connection failure, a timeout does not call RevertirMarcaAsync; the
                    // user is asked to check for an invoice before retrying.
                    resultado.Error = "El servicio de facturación no respondió a tiempo; verifique la factura antes de reintentar.";
                    return resultado;
                }
                catch (HttpRequestException ex)
                {
                    _logger.LogError(ex, "No se pudo contactar al servicio de facturación para el registro {IdEntrante}.", idEntrante);
                    // The request never reached the service, so the mark is reverted (when
                    // `extras` holds) before returning.
                    await RevertirMarcaAsync(conn, idEntrante, extras);
                    resultado.Error = "No se pudo contactar al servicio de facturación.";
                    return resultado;
                }

                if (!respuesta.IsSuccessStatusCode)
                {
                    // Only the first 500 characters of the body are logged. No revert happens on
                    // this path.
                    _logger.LogWarning("El servicio de facturación respondió {Status} para el registro {IdEntrante}: {Cuerpo}", (int)respuesta.StatusCode, idEntrante, cuerpo.Length > 500 ? cuerpo.Substring(0, 500) : cuerpo);
                    resultado.Error = "El servicio de facturación rechazó la solicitud.";
                    return resultado;
                }

                // The response is read loosely. `success` is taken only when it is a boolean,
                // `documentId` matches its name ignoring case and must fit in Int64, and `folio`
                // and `message` are taken only when they are strings. A malformed body leaves
                // `exito` false and falls into the failure branch below.
                long documentId = 0L;
                string? folio = null;
                string? mensaje = null;
                var exito = false;
                try
                {
                    using var doc = JsonDocument.Parse(cuerpo);
                    foreach (var prop in doc.RootElement.EnumerateObject())
                    {
                        if (prop.NameEquals("success") && prop.Value.ValueKind is JsonValueKind.True or JsonValueKind.False)
                        {
                            exito = prop.Value.GetBoolean();
                        }
                        else
                        {
                            if (prop.Name.Equals("documentId", StringComparison.OrdinalIgnoreCase) && prop.Value.TryGetInt64(out var id))
                            {
                                documentId = id;
                                continue;
                            }
                            if (prop.NameEquals("folio") && prop.Value.ValueKind == JsonValueKind.String)
                            {
                                folio = prop.Value.GetString();
                                continue;
                            }
                            if (prop.NameEquals("message") && prop.Value.ValueKind == JsonValueKind.String)
                                mensaje = prop.Value.GetString();
                        }
                    }
                }
                catch (Exception ex) when (ex is JsonException || ex is InvalidOperationException)
                {
                }

                // Both a true `success` and a positive document id are needed. The mark is
                // reverted only when the trimmed body starts with "<", such as an HTML page; a
                // JSON failure leaves it in place.
                if (!(exito && documentId > 0L))
                {
                    _logger.LogWarning("El timbrado del registro {IdEntrante} no devolvió documento: {Mensaje}", idEntrante, mensaje);
                    if (cuerpo.Length > 0 && cuerpo.TrimStart().StartsWith("<"))
                        await RevertirMarcaAsync(conn, idEntrante, extras);
                    resultado.Error = "OCBZ0014: El timbrado no devolvió factura. " + MensajeParaUsuario(mensaje);
                    return resultado;
                }

                {
                    // All post-invoice writes use a separate connection and one transaction, so
                    // they commit together. If anything throws before CommitAsync, disposing the
                    // uncommitted transaction rolls it back, while the lock connection stays
                    // untouched.
                    await using var cnPersistente = new SqlConnection(cadena);
                    await cnPersistente.OpenAsync();
                    await using var txSim = (SqlTransaction)await cnPersistente.BeginTransactionAsync();

                    // Per-line balances are written only when that storage exists, one row per
                    // billed line with its quantity, prorated amount and the new document id.
                    var conSaldos = await TieneSaldosPorLineaAsync(cnPersistente, txSim);
                    if (conSaldos)
                        foreach (var l in aFacturar)
                            await cnPersistente.RegistrarSaldoLineaAsync(txSim, idEntrante, documentId, l.Linea, l.Cantidad, l.Importe, Preview(usuario, 100));

                    // Something remains pending when any line was not billed now or was billed
                    // below its prior balance. For example, a balance of 4 with 3 billed gives
                    // "Parcial". Without balance storage the status is always "Facturada".
                    var quedaPendiente = pares.Any(l => !cantidadAhora.TryGetValue(l.Linea, out var c) || c < (saldos.TryGetValue(l.Linea, out var s) ? s : l.Cantidad) - 0.000001m);
                    await cnPersistente.ActualizarEstatusEntranteAsync(txSim, extras, conSaldos && quedaPendiente ? "Parcial" : "Facturada", documentId, Preview(usuario, 100), idEntrante);
                    resultado.Parcial = conSaldos && quedaPendiente;

                    // The customer's catalogue, when one exists, gets its last-use date stamped,
                    // and each line's identifier and description are saved as an equivalence to
                    // the chosen product.
                    var idCatalogo = await ObtenerCatalogoClienteAsync(cnPersistente, ent.ClienteId.Value, txSim);
                    if (idCatalogo.HasValue)
                        await cnPersistente.EjecutarAsync(txSim, "UPDATE BuzonOCCatalogoCliente SET FechaUso = GETDATE() WHERE Id = " + idCatalogo.Value.ToString());

                    foreach (var l in aFacturar)
                    {
                        var idProducto = productoPorLinea[l.Linea];
                        await cnPersistente.GuardarProductoLineaAsync(txSim, idProducto, idEntrante, l.Linea);
                        if (idCatalogo.HasValue)
                            await GuardarEquivalenciaAsync(cnPersistente, txSim, idCatalogo.Value, l.NoIdentificacion, l.Descripcion, idProducto);
                    }

                    await txSim.CommitAsync();

                    // The total check runs after commit and only for a full first invoicing. A
                    // document total of 1160.00 against an order total of 1159.90 differs by 0.10
                    // > 0.05, so a warning is added without failing.
                    var totalDocumento = await cnPersistente.GetTotalDocumentoAsync(documentId);
                    if (esTotal && totalDocumento is not null && ent.Total is not null && Math.Abs(totalDocumento.Value - ent.Total.Value) > 0.05m)
                        resultado.Avisos.Add("Precio ajustado por alerta: Total " + totalDocumento.Value.ToString("N2") + " vs OC " + ent.Total.Value.ToString("N2") + ".");
                }

                _logger.LogInformation("Registro {IdEntrante} facturado: documento {DocumentId}, folio {Folio}, usuario {Usuario}.", idEntrante, documentId, folio, usuario);
                // Parcial was already set inside the transaction block; only the success flag,
                // document id and folio remain.
                resultado.Ok = true;
                resultado.DocumentId = documentId;
                resultado.Folio = folio;
                return resultado;
            }
            finally
            {
                try
                {
                    // The lock is released on the same connection that acquired it. A failure here
                    // is logged and swallowed, so it cannot replace the method's return value or
                    // exception.
                    await conn.LiberarSpIdempotenciaLockAsync(llaveLock);
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "No se pudo liberar el lock {Llave}.", llaveLock);
                }
            }
        }
    }
}
