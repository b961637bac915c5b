/*
 * Imports a received CFDI XML tied to a purchase quotation, and separately links a purchase order
 * produced by a request to its finance operation and document. ImportarCfdiCotizacionXml parses
 * the XML and stops if the stamp UUID is blank or already recorded for the same finance operation
 * and document. Otherwise it uploads the XML, reads header values, resolves an order through
 * related UUIDs, then stores the order link, the CFDI row and the file, all on the caller's open
 * connection. ImportarCfdiRefs reads the order id from the finished response and the references
 * from the request body, and opens its own connection.
 */
using System.Text.Json;
using System.Xml.Linq;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    // ═══ Cotización Enviada CFDI ═══

    private async Task<bool> ImportarCfdiCotizacionXml(Microsoft.Data.SqlClient.SqlConnection db, string? xml, long finOpId, long documentId)
    {
        // Blank or whitespace XML returns false before any parsing, so nothing is logged or
        // stored.
        if (string.IsNullOrWhiteSpace(xml)) return false;

        XDocument doc;
        // A parse failure is logged and reported as false instead of being thrown.
        try { doc = CargarXmlSeguro(xml); }
        catch (Exception ex) { _logger.LogWarning(ex, "   Error parseando XML cotización"); return false; }

        var root = doc.Root; if (root == null) return false;
        var ns = root.Name.Namespace;
        // The UUID is read only from the TimbreFiscalDigital stamp namespace, whatever namespace
        // the root uses; ns is used for Emisor and Receptor.
        XNamespace tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
        var timbre = root.Descendants(tfd + "TimbreFiscalDigital").FirstOrDefault();
        // Trimmed and upper-cased so duplicate checks and related-UUID matches compare the same
        // form.
        var uuidC = Attr(timbre, "UUID").Trim().ToUpperInvariant();
        if (string.IsNullOrWhiteSpace(uuidC)) { _logger.LogWarning("   UUID vacío — no se importa cotización"); return false; }

        // Duplicado?
        var dup = await FlujoDuplicados.Documento(db, uuidC, finOpId, documentId);
        // A positive id means this UUID is already recorded for this finance operation and
        // document, so the import stops before uploading or storing anything.
        if (dup > 0) { _logger.LogWarning("   ⚠️ [DUPLICADO] UUID={U} ya existe Id={Id} DocumentId={D} FinOpId={F}", uuidC, dup, documentId, finOpId); return false; }

        var tipo = Attr(root, "TipoDeComprobante").Trim().ToUpperInvariant();
        var emE = root.Element(ns + "Emisor");
        var reE = root.Element(ns + "Receptor");
        var rfcEm = Attr(emE, "Rfc").Trim(); var rfcRe = Attr(reE, "Rfc").Trim();

        var (rfcActiva, _) = await EmpresaRfcActiva();
        // The upload happens before the order lookup and insert, so a later failed insert does not
        // undo it.
        await SubirCfdiRecibidoAlAdd(xml, rfcActiva);

        var razon = Attr(emE, "Nombre").Trim();
        // Falls back to a lowercase "version" attribute when "Version" is empty.
        var version = Attr(root, "Version"); if (string.IsNullOrEmpty(version)) version = Attr(root, "version");
        var serie = Attr(root, "Serie");
        var folio = Attr(root, "Folio");
        var moneda = Attr(root, "Moneda"); if (string.IsNullOrEmpty(moneda)) moneda = "MXN";
        var fecha = Attr(root, "Fecha");
        var fechaTimbrado = Attr(timbre, "FechaTimbrado");
        var subtotal = Dec(Attr(root, "SubTotal"));
        // For payment type P the header Total is ignored and the sum of Monto over every Pago
        // element is used instead: two Pago elements of 100 and 50 give 150. The type letter is
        // then mapped to a concept name, and an unlisted letter passes through unchanged.
        var total = tipo == "P"
            ? root.Descendants().Where(e => e.Name.LocalName == "Pago").Sum(p => Dec(Attr(p, "Monto")))
            : Dec(Attr(root, "Total"));

        // Conceptos
        string concepto = tipo switch { "E" => "NOTA_CREDITO", "T" => "TRASLADO", "P" => "PAGO", "I" => "FACTURA", _ => tipo };

        // Buscar pedido
        long orderId = 0;
        // Each related node contributes its UUID or IdDocumento, since concatenation keeps
        // whichever is present. The value is normalised like uuidC, blanks are dropped and repeats
        // are removed.
        var relacionados = root.Descendants()
            .Where(e => e.Name.LocalName == "CfdiRelacionado" || e.Name.LocalName == "DoctoRelacionado")
            .Select(e => (Attr(e, "UUID") + Attr(e, "IdDocumento")).Trim().ToUpperInvariant())
            .Where(s => !string.IsNullOrWhiteSpace(s))
            .Distinct()
            .ToList();
        // The first related UUID that resolves to a positive order wins; if none does, orderId
        // stays 0.
        foreach (var relUuid in relacionados)
        {
            var x = await QRequests.PedidoPorUUID(db, relUuid);
            if (x.HasValue && x.Value > 0) { orderId = x.Value; break; }
        }

        // Called even when no order was found, in which case orderId is 0.
        await QRequests.GuardarPedidoFromXml(db, uuidC, xml, orderId);

        // Guardar
        try
        {
            var dupFinal = await FlujoDuplicados.Documento(db, uuidC, finOpId, documentId);
            if (dupFinal > 0) _logger.LogWarning("   ⚠️ [DUPLICADO] UUID={U} ya registrado Id={Id} DocumentId={D} FinOpId={F}", uuidC, dupFinal, documentId, finOpId);

            await QRequests.InsertarCfdiFlujo(db, new
            {
                UUID = uuidC,
                FinOp = finOpId,
                DocId = documentId,
                Tipo = concepto,
                RfcE = rfcEm,
                RfcR = rfcRe,
                Razon = razon,
                FechaE = fecha,
                FechaC = fechaTimbrado,
                Total = total,
                SubTotal = subtotal,
                Version = version,
                Serie = serie,
                Folio = folio,
                Moneda = moneda,
                File = uuidC + ".xml"
            });
        }
        catch (Exception ex) { _logger.LogWarning(ex, "   ⚠️ Error guardando CFDI {U}", uuidC); }

        // Runs even if the insert above failed, since that failure is only logged, and the method
        // still returns true.
        await GuardarXmlEnCarpetaLorlerel(db, xml, uuidC);
        _logger.LogInformation("   ✅ CFDI cotización guardado UUID={U} Tipo={C} FinOp={F} Doc={D} OrderId={O}",
            uuidC, concepto, finOpId, documentId, orderId);
        return true;
    }

    // ═══ Ordenes Compra CFDI ═══

    private async Task ImportarCfdiRefs(IActionResult result, JsonElement body)
    {
        // Every failure below is logged as a warning and swallowed, so the caller's result is
        // unaffected.
        try
        {
            // Only a ContentResult with non-empty content can carry an order id to read.
            if (result is not ContentResult content || string.IsNullOrEmpty(content.Content)) return;

            int openDocId = 0;
            // Each numeric reference is read only when the body value is a JSON number; any other
            // kind leaves it at 0.
            if (body.TryGetProperty("documentId", out var d) && d.ValueKind == JsonValueKind.Number) d.TryGetInt32(out openDocId);
            var serie = body.TryGetProperty("serie", out var se) ? se.GetString() ?? "" : "";
            int folio = 0;
            if (body.TryGetProperty("folio", out var fo) && fo.ValueKind == JsonValueKind.Number) fo.TryGetInt32(out folio);
            long openFinOpId = 0;
            if (body.TryGetProperty("finOpId", out var f) && f.ValueKind == JsonValueKind.Number) f.TryGetInt64(out openFinOpId);

            // With no document, folio, finance operation or serie there is nothing to link.
            if (openDocId <= 0 && folio <= 0 && openFinOpId <= 0 && string.IsNullOrWhiteSpace(serie)) return;

            long orderId = 0;
            try
            {
                using var resp = JsonDocument.Parse(content.Content);
                var r = resp.RootElement;
                // Tries orderId, then id, then order_id. Invalid JSON or a non-numeric value
                // reaches the empty catch and leaves orderId at 0, which ends the method.
                if (r.TryGetProperty("orderId", out var o1) && o1.TryGetInt64(out var v1)) orderId = v1;
                else if (r.TryGetProperty("id", out var o2) && o2.TryGetInt64(out var v2)) orderId = v2;
                else if (r.TryGetProperty("order_id", out var o3) && o3.TryGetInt64(out var v3)) orderId = v3;
            }
            catch { }
            if (orderId <= 0) return;

            using var cn = new Microsoft.Data.SqlClient.SqlConnection(_connectionString);
            await cn.OpenAsync();

            if (openFinOpId > 0)
            {
                // This link has its own catch, so a failure here still lets the document link
                // below run.
                try { await QRequests.VincularFinOpPedido(cn, openFinOpId, orderId); }
                catch (Exception ex) { _logger.LogWarning(ex, "   ⚠️ Error vinculando FinOp={F} con OrderId={O}", openFinOpId, orderId); }
            }

            int? folioDoc = null;
            if (openDocId > 0)
            {
                // A found document supplies the folio and serie; a missing one zeroes openDocId,
                // so the link below depends on the body folio and serie alone.
                dynamic? docRow = await QRequests.DocumentoLorlerel(cn, openDocId);
                if (docRow != null)
                {
                    folioDoc = (int?)docRow.Folio;
                    serie = (string)docRow.Serie ?? "";
                }
                else
                {
                    _logger.LogWarning("   ⚠️ Documento no encontrado OrderId={O} DocumentId={D}", orderId, openDocId);
                    openDocId = 0;
                }
            }

            // Passes both the document's folio and the body folio, plus the user name, or an empty
            // string when there is no authenticated identity.
            if (openDocId > 0 || folio > 0 || !string.IsNullOrWhiteSpace(serie))
                await QRequests.VincularDocumentoPedido(cn, orderId, openDocId, serie, folioDoc, folio, User?.Identity?.Name ?? "");
        }
        catch (Exception ex) { _logger.LogWarning(ex, "   ⚠️ Error vinculando documento al pedido"); }
    }
}
