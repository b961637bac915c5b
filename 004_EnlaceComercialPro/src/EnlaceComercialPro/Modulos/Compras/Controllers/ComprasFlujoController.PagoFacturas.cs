/*
 * Pays a batch of supplier invoices from a JSON body holding per-invoice amounts, a comment, an
 * optional payment date and an optional XML. After parsing, it opens one SQL connection and runs
 * its checks in a fixed order: schema, invoice read, pending authorization flow, batch XML,
 * per-invoice locks, payment authorization, self-approval under segregation, then balance and
 * date. Only when all pass is a normalized copy of the body forwarded to the bridge and the XML
 * persisted. Every exit after locks are taken, errors included, releases them in the finally block
 * before the connection is disposed.
 */
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        [HttpPost("procesar")]
        public async Task<IActionResult> Procesar([FromBody] JsonElement body)
        {
            if (body.ValueKind != JsonValueKind.Object)
                return BadRequest(new { ok = false, success = false, error = "JSON inválido." });

            // ---- Entrada: montos por factura + comentario único + XML opcional ----
            var montos = new Dictionary<long, decimal>();
            if (body.TryGetProperty("montos", out var montosEl) && montosEl.ValueKind == JsonValueKind.Array)
            {
                foreach (var item in montosEl.EnumerateArray())
                {
                    // Non-object entries and entries without a positive integer docId are skipped
                    // silently, not rejected.
                    if (item.ValueKind != JsonValueKind.Object) continue;
                    if (!item.TryGetProperty("docId", out var dEl) ||
                        dEl.ValueKind != JsonValueKind.Number || !dEl.TryGetInt64(out var docId) || docId <= 0)
                        continue;
                    // A missing or non-numeric monto, or one TryGetDecimal cannot read, stays 0
                    // and is rejected by the check below.
                    decimal monto = 0m;
                    if (item.TryGetProperty("monto", out var mEl) && mEl.ValueKind == JsonValueKind.Number)
                        mEl.TryGetDecimal(out monto);
                    // Rounding happens before the positive check, so 0.004 becomes 0.00 and is
                    // rejected, while 10.005 becomes 10.01.
                    monto = Math.Round(monto, 2, MidpointRounding.AwayFromZero);
                    if (monto <= 0m)
                        return BadRequest(new { ok = false, success = false, error = "Cada monto aplicado debe ser mayor a 0." });
                    // Repeated docIds are summed: entries of 5 and 3.5 for docId 7 become one
                    // amount of 8.50.
                    montos[docId] = (montos.TryGetValue(docId, out var prev) ? prev : 0m) + monto;
                }
            }
            if (montos.Count == 0)
                return BadRequest(new { ok = false, success = false, error = "Debe indicar al menos una factura con monto aplicado." });

            // A missing or non-string comment becomes empty, and the 255 limit applies after
            // trimming.
            var comentario = body.TryGetProperty("comentario", out var cEl) && cEl.ValueKind == JsonValueKind.String
                ? (cEl.GetString() ?? "").Trim() : "";
            if (comentario.Length > 255)
                return BadRequest(new { ok = false, success = false, error = "El comentario es demasiado largo (máximo 255 caracteres)." });

            DateTime? fechaDocumento = null;
            if (body.TryGetProperty("fechaDocumento", out var fdEl) && fdEl.ValueKind == JsonValueKind.String
                && !string.IsNullOrWhiteSpace(fdEl.GetString()))
            {
                // Only the exact yyyy-MM-dd form is accepted, and any other text is rejected
                // rather than ignored.
                if (!DateTime.TryParseExact(fdEl.GetString()!.Trim(), "yyyy-MM-dd",
                        System.Globalization.CultureInfo.InvariantCulture,
                        System.Globalization.DateTimeStyles.None, out var fd))
                    return BadRequest(new { ok = false, success = false, error = "La fecha de pago no tiene un formato válido." });
                // Compared with the server's local date, so the day three days after today is the
                // last one accepted.
                if (fd.Date > DateTime.Today.AddDays(3))
                    return BadRequest(new { ok = false, success = false, error = "La fecha de pago no puede ser mayor a 3 días en el futuro." });
                fechaDocumento = fd.Date;
            }

            var xmlContenido = XmlContenidoDe(body);
            // Empty for an unidentified caller, which only blocks the request when segregated
            // payment is on.
            var usuario = (User?.Identity?.Name ?? "").Trim();

            // Sorted ids fix the order of locks, bridge amounts and balance checks, so two batches
            // sharing invoices request their locks in the same order.
            var docIds = montos.Keys.OrderBy(x => x).ToList();
            var procesados = new List<long>();
            // Declared outside the try so the finally block can release locks on this connection
            // and dispose it.
            SqlConnection? cn = null;
            try
            {
                cn = new SqlConnection(_connectionString);
                await cn.OpenAsync();

                if (!await AutorizacionSchemaOkAsync(cn, null))
                    return AutSchemaFaltaResult();

                var facs = await LeerFacturasPagoAsync(cn, docIds, FolioSql("d", "FOLIO"));
                // Falls back to the numeric id when the invoice row was not found.
                string FolioDe(long d) =>
                    facs.TryGetValue(d, out var f) ? f.Folio : d.ToString(CultureInfo.InvariantCulture);

                // Any invoice already tied to an authorization request blocks the whole batch with
                // 409.
                if (docIds.Any(d => facs.TryGetValue(d, out var drv) && drv.IdReqAut != null))
                    return StatusCode(409, new
                    {
                        ok = false,
                        success = false,
                        error =
                            "Ya existen cuentas pendientes en flujo de autorización para una o más facturas. Armonice el flujo existente antes de iniciar uno nuevo."
                    });

                // Adjunto XML: se valida una vez para todo el lote.
                if (!string.IsNullOrWhiteSpace(xmlContenido))
                {
                    // Supplier ids come only from invoices that were found; an XML is allowed only
                    // when they are all one supplier.
                    var provsLote = facs.Values.Select(x => x.ProvId).Distinct().ToList();
                    if (provsLote.Count != 1)
                        return BadRequest(new
                        {
                            ok = false,
                            success = false,
                            error = "Solo puede adjuntar un XML cuando el lote pertenece a un único proveedor."
                        });
                    var xmlError = await ValidarXmlPagoNotaAsync(cn, xmlContenido!, true, provsLote[0],
                        docIds, "FC", null, 0, 0, strictTaxRate: true);
                    // A non-null result is the validation message, returned to the caller after a
                    // fixed prefix.
                    if (xmlError != null)
                        return BadRequest(new { ok = false, success = false, error = "El XML adjunto no es válido: " + xmlError });
                }

                // Candado por documento: evita procesar la misma factura en paralelo.
                foreach (var docId in docIds)
                {
                    // A negative result means another session holds this invoice; locks already
                    // taken are still released in the finally block.
                    if (await AdquirirCandadoAsync(cn, $"ComprasFlujo:procesar:docto:{docId}") < 0)
                        return StatusCode(409, new
                        {
                            ok = false,
                            success = false,
                            error = "La factura " + FolioDe(docId) + " se está procesando en otra sesión. Intente de nuevo en unos momentos."
                        });
                    // Only locks actually acquired are recorded, so the finally block never
                    // releases one this request did not take.
                    procesados.Add(docId);
                }

                var autorizadas = await AutorizacionesDocumentosAsync(cn, docIds);
                var sinAutorizacion = docIds.Where(d => !autorizadas.Contains(d)).ToList();
                // Missing authorization is reported with HTTP 200 and ok false, not an error
                // status.
                if (sinAutorizacion.Count > 0)
                    return Ok(new
                    {
                        ok = false,
                        success = false,
                        error = "Hay facturas sin autorización de pago: "
                            + string.Join(", ", sinAutorizacion.Select(FolioDe))
                            + ". Solicite la autorización antes de procesar el flujo."
                    });

                // Con pago segregado nadie puede pagar lo que él mismo autorizó.
                if (await LeerPagoSegregadoAsync(cn))
                {
                    if (string.IsNullOrWhiteSpace(usuario))
                        return StatusCode(401, new { ok = false, success = false, error = "No se pudo identificar al usuario que procesa el pago." });
                    // The caller is rejected if they match either the recorded authorizer or the
                    // first authorizer of any invoice.
                    foreach (var fila in await LeerAutorizadoresAsync(cn, docIds))
                    {
                        if (MismoUsuario(usuario, fila.AutorizadoPor) || MismoUsuario(usuario, fila.PrimerAutorizador))
                            return BadRequest(new
                            {
                                ok = false,
                                success = false,
                                error = "La factura " + FolioDe(fila.DocumentID) + " fue autorizada por usted; otro usuario debe procesar el pago."
                            });
                    }
                }

                var saldos = await LeerSaldosAsync(cn, docIds, SaldoRealSql("d"));
                foreach (var docId in docIds)
                {
                    // An invoice with no balance row fails the batch with 409 before any amount is
                    // compared.
                    if (!saldos.TryGetValue(docId, out var saldo))
                        return StatusCode(409, new
                        {
                            ok = false,
                            success = false,
                            error = "La factura " + FolioDe(docId) + " no se encontró o ya no está disponible."
                        });
                    // A balance of 0.01 or less counts as fully paid.
                    if (saldo <= 0.01m)
                        return StatusCode(409, new
                        {
                            ok = false,
                            success = false,
                            error = "La factura " + FolioDe(docId) + " ya no tiene saldo pendiente."
                        });
                    // An amount equal to the balance is allowed; only an amount above it is
                    // rejected.
                    if (montos[docId] > saldo)
                        return BadRequest(new
                        {
                            ok = false,
                            success = false,
                            error = $"El monto aplicado a la factura {FolioDe(docId)}: {montos[docId].ToString("C2", _mx)} excede su saldo ({saldo.ToString("C2", _mx)})."
                        });
                    // The payment date, when given, may not fall before the invoice date.
                    if (fechaDocumento.HasValue && fechaDocumento.Value < facs[docId].Fecha.Date)
                        return BadRequest(new
                        {
                            ok = false,
                            success = false,
                            error = $"La fecha de pago es anterior a la fecha de la factura {FolioDe(docId)}: {facs[docId].Fecha:yyyy-MM-dd}."
                        });
                }

                // Cuerpo normalizado: montos agregados por factura, comentario recortado y fecha validada.
                var nodo = JsonNode.Parse(body.GetRawText()) as JsonObject ?? new JsonObject();
                // Replaces the caller's montos with one entry per invoice in sorted order, holding
                // the summed, rounded amount.
                var montosNodo = new JsonArray();
                foreach (var docId in docIds)
                    montosNodo.Add(new JsonObject { ["docId"] = docId, ["monto"] = montos[docId] });
                nodo["montos"] = montosNodo;
                nodo["comentario"] = comentario;
                // The date is written back in canonical form, or removed when it was absent or
                // blank; other body properties pass through unchanged.
                if (fechaDocumento.HasValue)
                    nodo["fechaDocumento"] = fechaDocumento.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                else
                    nodo.Remove("fechaDocumento");

                // The document stays alive through the bridge call and the XML step because cuerpo
                // is a view into it and would be invalid once it is disposed.
                using var doc = JsonDocument.Parse(nodo.ToJsonString());
                var cuerpo = doc.RootElement;
                var resultado = await ProxyAlBridge("compras-flujo/procesar", cuerpo, "ComprasFlujo.Procesar");
                var docIdCreado = JsonLong(InfoResultado(resultado).Item3, "docId");
                // Runs after the bridge call and receives its result alongside the normalized
                // body.
                var xmlGuardado = await PersistirXmlSiPresente(cuerpo, resultado, true);
                // The bridge response is returned with an added xmlPersistido field reporting the
                // XML outcome.
                return AgregarCampoJson(resultado, "xmlPersistido", xmlGuardado);
            }
            catch (Exception ex)
            {
                // Exception details are only logged; the caller gets a generic 500.
                _logger.LogError(ex, "ProcesarCuentaPagar Flujo: error al procesar el lote.");
                return StatusCode(500, new { ok = false, success = false, error = "Error interno del servidor." });
            }
            finally
            {
                // Liberar los candados de los documentos tomados.
                if (cn is not null)
                {
                    // Each lock is released on its own, so one failed release is logged and does
                    // not stop the others or the disposal.
                    foreach (var pd in procesados)
                        try
                        {
                            await LiberarCandadoAsync(cn, $"ComprasFlujo:procesar:docto:{pd}");
                        }
                        catch (Exception exD)
                        {
                            _logger.LogWarning(exD, "No se pudo liberar el candado del documento {DocId}.", pd);
                        }

                    // Disposed only after the locks are released, since they are released through
                    // this same connection.
                    await cn.DisposeAsync();
                }
            }
        }
    }
}
