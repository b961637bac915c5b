/*
 * More actions that only the older copy of this controller (Controllers/FacturasSDKController*.cs,
 * left out of the build) has, carried here unchanged so no job is lost: creating and cloning an
 * invoice through the bridge (.3; the clone as .17 and .4 have it, the fuller of the two clones),
 * e-mailing an invoice (.6, [NonAction]: its route and request are served by the module's EnviarEmailFactura piece), the
 * print format (.7) and tracking a
 * stamp on the bridge (.12; its stamping and pre-stamp check repeat the built ones).
 * The older copy's class-level role rule stands on each carried action.
 */
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Net.Http.Json;
using System.Security.Claims;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        // ── from Controllers/FacturasSDKController.3.cs
    // (ImportarXml — endpoint retirado.) Usaba importarDesdeXml con bugs:
    //   - PendingNavFlush NO se crea → guardar() retornaba -1.
    //   - Las partidas quedaban vacías porque el SDK requiere llamar
    //     "mostrarPantallaImportarXml/importarXml + leer DVC + guardar" (flow oficial).
    // El módulo XMLs Recibidos ya cubre el caso para CFDIs producidos por SAT,
    // con el flow oficial completo.
    //
    // Si alguien hace POST a este endpoint, devolvemos 410 Gone con mensaje claro.
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpPost("importar-xml-DEPRECATED-DO-NOT-USE-REMOVED")]
    [RequestSizeLimit(5_000_000)]
    public IActionResult ImportarXml_Removed()
    {
        // Answers 410 Gone on every call without reading the body, so the route and its role rule
        // still exist only to send callers to the other module's path named in the message.
        return StatusCode(410, new { error = "Endpoint retirado. Usa el módulo XMLs Recibidos: /Finanzas/SATXMLRecibidos" });
    }

    // =========================================================================
    // 2. Crear factura con al menos una partida.
    //    Body: { clienteId, titulo?, serie?, comments?, moduleId?, productos[] }
    //    CFDI 4.0 fields con defaults (moneda MXN, tipoCambio 1, metodoPago PPD,
    //    formaPago 99, usoCfdi G03).
    // =========================================================================
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpPost("crear")]
    [EnlaceComercialPro.Filters.Idempotency]
    public async Task<IActionResult> CrearFactura([FromBody] JsonElement body)
    {
        // Any exception that escapes the steps below, including a failed bridge call that is not a
        // timeout, ends in the outer catch as a 500 carrying the exception message.
        try
        {
            // clienteId must be an integral JSON number above zero; a missing property, a
            // fractional number such as 3.5 (TryGetInt64 fails) or a value of 0 or less all fall
            // to the 400 below.
            long clienteId = body.TryGetProperty("clienteId", out var cv) && cv.TryGetInt64(out var c) ? c : 0L;
            if (clienteId <= 0) return BadRequest(new { error = "clienteId requerido (>0)." });

            // A text field is used only when the property holds a JSON string; a missing property,
            // null or a number leaves it empty, and an empty title is replaced by "Factura nueva"
            // when the payload is built.
            string titulo   = body.TryGetProperty("titulo",   out var tv) && tv.ValueKind == JsonValueKind.String ? tv.GetString() ?? "" : "";
            string serie    = body.TryGetProperty("serie",    out var sv) && sv.ValueKind == JsonValueKind.String ? sv.GetString() ?? "" : "";
            string comments = body.TryGetProperty("comments", out var ov) && ov.ValueKind == JsonValueKind.String ? ov.GetString() ?? "" : "";
            // moduleId falls back to 4 when it is absent or not an integral number; the value is
            // passed to the bridge unchanged.
            long moduleId   = body.TryGetProperty("moduleId", out var mv) && mv.TryGetInt64(out var m) ? m : 4L;
            // The CFDI defaults (PPD, 99, G03, MXN, rate 1) apply only when the property is
            // missing or not a string; a string that is present but empty is passed through as an
            // empty string.
            string metodoPago = body.TryGetProperty("metodoPago", out var mp) && mp.ValueKind == JsonValueKind.String ? mp.GetString() ?? "PPD" : "PPD";
            string formaPago  = body.TryGetProperty("formaPago",  out var fp) && fp.ValueKind == JsonValueKind.String ? fp.GetString() ?? "99" : "99";
            string usoCfdi    = body.TryGetProperty("usoCfdi",    out var uv) && uv.ValueKind == JsonValueKind.String ? uv.GetString() ?? "G03" : "G03";
            // tipoCambio accepts any JSON number, integral or not, for example 17.25; when it is
            // absent the rate sent is 1.0.
            double tipoCambio = body.TryGetProperty("tipoCambio", out var tc) && tc.TryGetDouble(out var t) ? t : 1.0;
            string moneda     = body.TryGetProperty("moneda",     out var md) && md.ValueKind == JsonValueKind.String ? md.GetString() ?? "MXN" : "MXN";

            // Partidas iniciales. Se incluyen en el body que el Bridge pasa a
            // SetCteProv::agregarMovto.
            // Cada partida: { productoId, cantidad, precio, descripcion?, clave?, descuento? }
            var productos = new List<object>();
            // Only an array is read; if "productos" is an object or is missing, the list stays
            // empty and the request ends in the 400 for having no items.
            if (body.TryGetProperty("productos", out var pp) && pp.ValueKind == JsonValueKind.Array)
            {
                // Every array element becomes one item, in the order sent, so the order of the
                // lines in the request is the order the bridge receives them.
                foreach (var p in pp.EnumerateArray())
                {
                    // A missing productoId becomes 0 and is forwarded as 0; no item is rejected
                    // here, and only an empty list stops the request.
                    long productoId   = p.TryGetProperty("productoId",   out var pq) && pq.TryGetInt64(out var pqv) ? pqv : 0;
                    // Quantity defaults to 1 and price to 0, so an item given only a productoId is
                    // sent as one unit at price 0.
                    double cantidad   = p.TryGetProperty("cantidad",     out var ct) && ct.TryGetDouble(out var ctt) ? ctt : 1.0;
                    double precio     = p.TryGetProperty("precio",       out var pr) && pr.TryGetDouble(out var prr) ? prr : 0.0;
                    string descrip    = p.TryGetProperty("descripcion",  out var ds) && ds.ValueKind == JsonValueKind.String ? ds.GetString() ?? "" : "";
                    string clave      = p.TryGetProperty("clave",        out var kv) && kv.ValueKind == JsonValueKind.String ? kv.GetString() ?? "" : "";
                    double descuento  = p.TryGetProperty("descuento",    out var de) && de.TryGetDouble(out var dee) ? dee : 0.0;
                    // The tax object code defaults to "02" when absent, and that is the same
                    // fallback ClonarFactura uses when it reads ObjetoImpuesto from the database.
                    string objImp     = p.TryGetProperty("objetoImpuesto", out var oi) && oi.ValueKind == JsonValueKind.String ? oi.GetString() ?? "02" : "02";
                    string claveSAT   = p.TryGetProperty("claveProdServ",  out var cs) && cs.ValueKind == JsonValueKind.String ? cs.GetString() ?? "" : "";
                    string claveUnidad= p.TryGetProperty("claveUnidad",    out var cu) && cu.ValueKind == JsonValueKind.String ? cu.GetString() ?? "" : "";
                    string unidad     = p.TryGetProperty("unidad",         out var un) && un.ValueKind == JsonValueKind.String ? un.GetString() ?? "" : "";
                    // tasaImpuesto and tasaIeps are forwarded as given, with no check of range or
                    // scale, and each is 0 when absent.
                    double tasaIva    = p.TryGetProperty("tasaImpuesto",   out var ti) && ti.TryGetDouble(out var tii) ? tii : 0.0;
                    double tasaIeps   = p.TryGetProperty("tasaIeps",       out var ie) && ie.TryGetDouble(out var iee) ? iee : 0.0;

                    // The anonymous object's property names become the JSON keys the bridge reads,
                    // so renaming one here changes what is sent to the bridge.
                    productos.Add(new {
                        productoId, cantidad, precio, descripcion = descrip, clave,
                        descuento, objetoImpuesto = objImp,
                        claveProdServ = claveSAT, claveUnidad = claveUnidad, unidad = unidad,
                        tasaImpuesto = tasaIva, tasaIeps = tasaIeps
                    });
                }
            }

            // Sin partidas no tiene sentido crear una factura nueva. Forzamos
            // al frontend a pasar al menos una partida.
            if (productos.Count == 0)
                return BadRequest(new { error = "Una factura nueva requiere al menos una partida." });

            // documentID 0 goes out with a new creation; the id of the new document is read later
            // from the bridge's reply and not from this payload.
            var payload = new
            {
                documentID   = 0L,
                clienteId    = clienteId,
                titulo       = string.IsNullOrEmpty(titulo) ? "Factura nueva" : titulo,
                comments     = comments,
                references   = "",
                moduleId     = moduleId,
                serie        = serie,
                moneda       = moneda,
                tipoCambio   = tipoCambio,
                metodoPago   = metodoPago,
                formaPago    = formaPago,
                usoCfdi      = usoCfdi,
                productos    = productos
            };

            // The client comes from the bridge factory and is disposed when the action returns;
            // its timeout is set before any request, because HttpClient does not accept a change
            // once a request has been sent.
            using var client = _bridgeFactory.Create();
            // 5 min concilia warmup + alta. 3 min no alcanzaba si el
            // usuario tenía otra op concurrente en el bridge (modal de Lorlerel
            // bloqueando, otra factura en curso, etc.) → "Tiempo agotado" falso.
            client.Timeout = TimeSpan.FromMinutes(5);

            // The default serializer options keep the property names exactly as they are spelled
            // in the anonymous type, which matters because the payload mixes casings such as
            // documentID and clienteId.
            var rawJson = JsonSerializer.Serialize(payload);
            // The body is sent as UTF-8 JSON so that accented text in the titles and descriptions
            // reaches the bridge unchanged.
            var content = new StringContent(rawJson, Encoding.UTF8, "application/json");

            // These are declared outside the try so that the status check and the parsing of the
            // id below can use them after the catch.
            HttpResponseMessage response;
            string raw;
            // Reading the body sits inside the same try as the POST, so a timeout that strikes
            // while the reply is still arriving is handled the same way as one that strikes before
            // it.
            try
            {
                // The same bridge path receives the clone payload in ClonarFactura, although that
                // payload uses other field names.
                response = await client.PostAsync("sdk/generar-factura", content);
                raw = await response.Content.ReadAsStringAsync();
            }
            catch (TaskCanceledException ex) when (!HttpContext.RequestAborted.IsCancellationRequested)
            {
                // El cliente .NET canceló por timeout en LEER la respuesta —
                // pero el bridge puede haber SEGUIDO y creado el doc tarde
                // (Lorlerel a veces es lento). Para evitar que el user reintente
                // y se dupliquen, devolvemos un mensaje claro.
                _logger.LogWarning(ex, "Timeout al crear factura vacía — bridge no respondió en 5min");
                // The filter on the catch above lets this branch run only when the incoming
                // request was not cancelled; a cancellation by the caller goes on to the outer
                // catch instead.
                return StatusCode(504, new
                {
                    ok = false,
                    error = "Timeout: el bridge tardó más de 5 min en crear la factura. " +
                            "Probablemente había otra operación BriteVex en curso."
                });
            }

            // The bridge's own status code is passed back, with its raw body placed in the error
            // text, so a bridge 400 reaches the caller as a 400.
            if (!response.IsSuccessStatusCode)
                return StatusCode((int)response.StatusCode, new { error = "Error en el Bridge: " + raw });

            // Extraer el documentId del response para que el frontend pueda aplicar
            // campos CFDI 4.0 via /actualizar. Si no se puede parsear, queda en 0.
            long newDocId = 0L;
            // A failure to parse the reply leaves the id at 0 and still returns 200, so a
            // documentId of 0 in the answer means the id could not be read, not that the creation
            // failed.
            try
            {
                // A reply that is not a JSON object makes EnumerateObject throw; the catch below
                // logs it at Debug level and the id stays 0.
                var jsonEl = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(raw);
                foreach (var prop in jsonEl.EnumerateObject())
                {
                    // Only top-level properties are checked, and the comparison ignores case, so
                    // "DocumentId", "docid" or "NEWDOCUMENTID" all count; a property nested inside
                    // another object is not found.
                    if (prop.Name.Equals("documentId", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("documentID", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("docId",      StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("newDocumentId", StringComparison.OrdinalIgnoreCase))
                    {
                        // The first matching property that holds an integer wins because of the
                        // break; for {"docId":"7","documentId":42} the string is skipped and 42 is
                        // taken.
                        if (prop.Value.TryGetInt64(out var v)) { newDocId = v; break; }
                    }
                }
            }
            catch (Exception exDoc) { _logger.LogDebug(exDoc, "No se pudo extraer DocumentID del response del bridge"); }

            // The log records 0 as the document id when it could not be extracted, which tells it
            // apart from a real id.
            _logger.LogInformation("[CrearFactura] Bridge creó doc {Id} para cliente {Cli}", newDocId, clienteId);
            // The raw bridge text is returned unparsed under "bridge", so the caller receives the
            // bridge's own fields as a string next to the extracted id.
            return Ok(new
            {
                ok = true,
                documentId = newDocId,
                message = "Factura creada. El frontend debe llamar /actualizar para aplicar campos CFDI 4.0.",
                bridge = raw
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al crear factura nueva");
            // Only the exception message reaches the client; the full exception goes to the log
            // entry above.
            return StatusCode(500, new { error = ex.Message });
        }
    }


        // ── from Controllers/FacturasSDKController.7.cs
    /// <summary>
    /// Every database text goes through here before it enters the page, so characters like &lt;,
    /// &amp; and quotes show as text. Null becomes an empty string.
    /// </summary>
    private static string CodificarHtml(object? valor) => WebUtility.HtmlEncode(valor?.ToString() ?? "");
    /// <summary>
    /// Genera formato HTML imprimible de una factura.
    /// </summary>
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpGet("formato/{documentId}")]
    public async Task<IActionResult> FormatoFactura(long documentId)
    {
        // Every failure, from the database or from a missing value being converted, becomes a 500
        // with plain text instead of a JSON body.
        try
        {
            // The connection is never opened here; Dapper opens a closed connection for each query
            // and closes it again afterwards.
            using var db = new SqlConnection(_connectionString);

            // Datos de la factura/documento
            var factura = await db.QueryFirstOrDefaultAsync(@"
                    SELECT v.DocumentID, v.FolioPrefix+v.Folio AS Folio, v.DateDocument,
                        v.BusinessEntityName, v.RFC, v.SubTotal, v.TotalTax, v.TotalDiscount,
                        v.TotalRetention, v.Total, v.Currency, v.UUID, v.CFDStatusName,
                        v.SalesRep, v.Title, v.Comments, v.PaymentTermName,
                        v.[Fecha SAT] AS FechaSAT, v.StatusPaidName,
                        be.Address1, be.Address2, be.City, be.StateProvince, be.PostalCode
                    FROM vwLBSDocCustomerInvoiceList v
                    LEFT JOIN orgBusinessEntity be ON v.BusinessEntityID = be.BusinessEntityID
                    WHERE v.DocumentID = @id", new { id = documentId });

            // Unlike the other actions, this answer is a plain-text 404 rather than a JSON object.
            if (factura == null) return NotFound("Factura no encontrada");

            // Items del documento
            var items = await db.QueryAsync(@"
                    SELECT di.Quantity, di.UnitPrice, di.Total, di.TaxAmount, di.DiscountAmount,
                        p.ProductName, p.ProductCode, u.UnitName
                    FROM docDocumentItem di
                    INNER JOIN orgProduct p ON di.ProductID = p.ProductID
                    LEFT JOIN orgUnit u ON di.UnitID = u.UnitID
                    WHERE di.DocumentID = @id AND di.DeletedOn IS NULL
                    ORDER BY di.DocumentItemID", new { id = documentId });

            // The date is printed as day/month/year, for example 05/03/2024, and as "--" when
            // DateDocument is null.
            var fechaStr = factura.DateDocument != null ? ((DateTime)factura.DateDocument).ToString("dd/MM/yyyy") : "--";
            // The three totals are cast straight to double, so each must be non-null; a null makes
            // the cast throw, and the catch returns a 500. In es-MX, "C2" turns 1234.5 into
            // $1,234.50.
            var total = ((double)factura.Total).ToString("C2", new CultureInfo("es-MX"));
            var subtotal = ((double)factura.SubTotal).ToString("C2", new CultureInfo("es-MX"));
            var impuestos = ((double)factura.TotalTax).ToString("C2", new CultureInfo("es-MX"));

            // Generar filas de productos
            var culture = new CultureInfo("es-MX");
            // The rows are built up by string concatenation in the order the query returned them,
            // by DocumentItemID.
            var filasProductos = "";
            // Lines are numbered from 1 in output order, using the post-increment inside the row,
            // so the first item shows 1 and the next 2.
            int ln = 1;
            // Items whose DeletedOn is set were filtered out in SQL, so the numbering skips
            // deleted lines and has no gaps.
            foreach (var item in items)
            {
                // A null quantity, price or total prints as 0 rather than stopping the page.
                double qty = item.Quantity ?? 0;
                double unitPrice = item.UnitPrice ?? 0;
                double lineTotal = item.Total ?? 0;
                // Product code, name and unit go through CodificarHtml because they come from the
                // database; the quantity uses the thread's current culture for N2, while prices
                // use es-MX.
                filasProductos += $@"<tr>
                        <td style='text-align:center;'>{ln++}</td>
                        <td>{CodificarHtml((object?)item.ProductCode)}</td>
                        <td>{CodificarHtml((object?)item.ProductName)}</td>
                        <td style='text-align:center;'>{CodificarHtml((object?)(item.UnitName ?? "--"))}</td>
                        <td style='text-align:center;'>{qty:N2}</td>
                        <td style='text-align:right;'>{unitPrice.ToString("C2", culture)}</td>
                        <td style='text-align:right;'>{lineTotal.ToString("C2", culture)}</td>
                    </tr>";
            }

            // Generar HTML completo
            var html = $@"<!DOCTYPE html>
<html lang='es'>
<head>
    <meta charset='utf-8'>
    <title>Factura {CodificarHtml((object?)factura.Folio)}</title>
    <style>
        * {{ margin: 0; padding: 0; box-sizing: border-box; }}
        body {{ font-family: 'Segoe UI', Tahoma, sans-serif; padding: 30px; color: #333; font-size: 12px; }}
        .header {{ display: flex; justify-content: space-between; border-bottom: 3px solid #1a365d; padding-bottom: 15px; margin-bottom: 20px; }}
        .header h1 {{ font-size: 22px; color: #1a365d; }}
        .header .folio {{ font-size: 28px; font-weight: bold; color: #1a365d; }}
        .info-grid {{ display: grid; grid-template-columns: 1fr 1fr; gap: 20px; margin-bottom: 20px; }}
        .info-box {{ background: #f7fafc; border: 1px solid #e2e8f0; border-radius: 6px; padding: 12px; }}
        .info-box h3 {{ color: #1a365d; font-size: 11px; text-transform: uppercase; margin-bottom: 8px; border-bottom: 1px solid #e2e8f0; padding-bottom: 4px; }}
        .info-box p {{ margin: 3px 0; font-size: 11px; }}
        .info-box .label {{ color: #718096; }}
        table.items {{ width: 100%; border-collapse: collapse; margin-bottom: 20px; }}
        table.items th {{ background: #1a365d; color: white; padding: 8px 6px; font-size: 10px; text-transform: uppercase; }}
        table.items td {{ padding: 6px; border-bottom: 1px solid #e2e8f0; font-size: 11px; }}
        table.items tr:nth-child(even) {{ background: #f7fafc; }}
        .totals {{ display: flex; justify-content: flex-end; }}
        .totals table {{ width: 280px; }}
        .totals td {{ padding: 4px 8px; font-size: 12px; }}
        .totals .total-row {{ font-size: 16px; font-weight: bold; color: #1a365d; border-top: 2px solid #1a365d; }}
        .uuid {{ margin-top: 20px; padding: 8px; background: #edf2f7; border-radius: 4px; font-family: monospace; font-size: 10px; color: #4a5568; text-align: center; }}
        @media print {{ body {{ padding: 15px; }} .no-print {{ display: none; }} }}
    </style>
</head>
<body>
    <div class='header'>
        <div>
            <h1>DISTRIBUIDORA MODELO SA</h1>
            <p style='color:#718096;'>Factura Comercial</p>
        </div>
        <div style='text-align:right;'>
            <div class='folio'>{CodificarHtml((object?)factura.Folio)}</div>
            <p><span class='label'>Fecha:</span> {fechaStr}</p>
            <p><span class='label'>Estatus:</span> {CodificarHtml((object?)(factura.CFDStatusName ?? "Borrador"))}</p>
        </div>
    </div>
    <div class='info-grid'>
        <div class='info-box'>
            <h3>Receptor</h3>
            <p><strong>{CodificarHtml((object?)factura.BusinessEntityName)}</strong></p>
            <p><span class='label'>RFC:</span> {CodificarHtml((object?)(factura.RFC ?? "--"))}</p>
            <p><span class='label'>Dirección:</span> {CodificarHtml((object?)(factura.Address1 ?? ""))} {CodificarHtml((object?)(factura.Address2 ?? ""))}</p>
            <p><span class='label'>Ciudad:</span> {CodificarHtml((object?)(factura.City ?? ""))}, {CodificarHtml((object?)(factura.StateProvince ?? ""))} {CodificarHtml((object?)(factura.PostalCode ?? ""))}</p>
        </div>
        <div class='info-box'>
            <h3>Detalles</h3>
            <p><span class='label'>Cond. Pago:</span> {CodificarHtml((object?)(factura.PaymentTermName ?? "--"))}</p>
            <p><span class='label'>Moneda:</span> {CodificarHtml((object?)(factura.Currency ?? "MXN"))}</p>
            <p><span class='label'>Agente:</span> {CodificarHtml((object?)(factura.SalesRep ?? "--"))}</p>
            <p><span class='label'>Estatus Pago:</span> {CodificarHtml((object?)(factura.StatusPaidName ?? "--"))}</p>
        </div>
    </div>
    <table class='items'>
        <thead><tr><th>#</th><th>Código</th><th>Descripción</th><th>Unidad</th><th>Cant.</th><th>P. Unit.</th><th>Importe</th></tr></thead>
        <tbody>{filasProductos}</tbody>
    </table>
    <div class='totals'>
        <table>
            <tr><td class='label'>Subtotal:</td><td style='text-align:right;'>{subtotal}</td></tr>
            <tr><td class='label'>IVA:</td><td style='text-align:right;'>{impuestos}</td></tr>
            {(factura.TotalDiscount > 0 ? $"<tr><td class='label'>Descuento:</td><td style='text-align:right;'>-{((double)factura.TotalDiscount).ToString("C2", culture)}</td></tr>" : "")}
            {(factura.TotalRetention > 0 ? $"<tr><td class='label'>Retención:</td><td style='text-align:right;'>-{((double)factura.TotalRetention).ToString("C2", culture)}</td></tr>" : "")}
            <tr class='total-row'><td>TOTAL:</td><td style='text-align:right;'>{total}</td></tr>
        </table>
    </div>
    {(factura.UUID != null ? $"<div class='uuid'>UUID: {CodificarHtml((object?)factura.UUID)}</div>" : "")}
    {(factura.Comments != null && factura.Comments != "" ? $"<p style='margin-top:10px;font-size:11px;color:#718096;'>Observaciones: {CodificarHtml((object?)factura.Comments)}</p>" : "")}
    <div class='no-print' style='margin-top:20px;text-align:center;'>
        <button onclick='window.print()' style='padding:10px 30px;background:#1a365d;color:white;border:none;border-radius:6px;cursor:pointer;font-size:14px;'>🖨️ Imprimir</button>
    </div>
</body>
</html>";

            // The HTML is returned directly as text/html, so the browser renders the page with its
            // Print button, and the no-print class hides that button when printing.
            return Content(html, "text/html");
        }
        catch (Exception ex)
        {
            // The exception message is appended to a plain-text 500.
            return StatusCode(500, "Error al generar formato: " + ex.Message);
        }
    }

        // ── from Controllers/FacturasSDKController.12.cs
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpGet("rastrear/{id}")]
    public async Task<IActionResult> Rastrear(long id)
    {
        // Each of the catches below maps one kind of failure to its own status: a timeout to 504,
        // a failed connection to 503 and anything else to 500.
        try
        {
            // A 10-second timeout is used because this is a lookup, not the minutes-long creation
            // the other bridge calls allow for.
            using var client = _bridgeFactory.Create();
            client.Timeout = TimeSpan.FromSeconds(10);
            // The id goes into the query string of the bridge's debug path as a number, so no
            // escaping is needed.
            var response = await client.GetAsync($"sdk/debug/id?id={id}");
            var result = await response.Content.ReadAsStringAsync();
            // Deserializing to object yields a JsonElement, which Ok writes back out, so a
            // successful bridge reply passes through as JSON; a success body that is not JSON
            // throws and ends in the last catch as a 500.
            if (response.IsSuccessStatusCode) return Ok(System.Text.Json.JsonSerializer.Deserialize<object>(result));
            // A failure keeps the bridge's status code and returns its body as text.
            return StatusCode((int)response.StatusCode, result);
        }
        catch (TaskCanceledException)
        {
            // The timeout and a cancelled request both arrive as TaskCanceledException, so either
            // one is reported as the 10-second timeout.
            return StatusCode(504, new { succeeded = false, message = "Bridge no respondió en 10s." });
        }
        catch (HttpRequestException ex)
        {
            // HttpRequestException covers a bridge that cannot be reached at all, reported as 503
            // with the exception message.
            return StatusCode(503, new { succeeded = false, message = "Bridge SDK no disponible.", error = ex.Message });
        }
        catch (Exception ex) { return StatusCode(500, new { succeeded = false, message = ex.Message }); }
    }

        // ── from Controllers/FacturasSDKController.17.cs
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpPost("{documentId:long}/clonar")]
    public async Task<IActionResult> ClonarFactura(long documentId, long? nuevoClienteId = null)
    {
        // The clone reads the original, gathers its fiscal data, asks the bridge to create a new
        // document, then writes back in a transaction the fields the bridge does not set; a
        // failure in any step before the bridge call means nothing is created.
        try
        {
            using var cn = new SqlConnection(_connectionString);
            // The connection is opened once because many queries and the schema checks share it.
            await cn.OpenAsync();

            // Capturar el schema de las tablas opcionales antes de armar los SELECTs.
            var schemaCfd      = await _schemaCache.GetColumnsAsync(cn, "docDocumentCFD");
            // When the per-item SAT table is missing, the items query takes its fixed-value
            // variant and the later copy of per-item SAT rows is skipped.
            var schemaCfdItem  = await _schemaCache.TableExistsAsync(cn, "docDocumentItemCFDiSAT");
            var schemaCurrency = await _schemaCache.TableExistsAsync(cn, "engCurrency");

            // 1. Validar que la factura original existe
            var original = await cn.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT
                        d.BusinessEntityID, d.Title, d.ModuleID, d.FolioPrefix, d.Folio, d.Comments,
                        d.SalesRepContactID, d.DepotID, d.CurrencyID, d.Rate, d.CommercialRate,
                        ISNULL(d.DiscountGlobalPerc, 0) AS DiscountGlobalPerc,
                        d.PaymentTermID, d.PaymentConditionID
                    FROM docDocument d WITH(NOLOCK)
                    WHERE d.DocumentID = @documentId AND d.DeletedOn IS NULL", new { documentId });

            // A document whose DeletedOn is set counts as missing, so a deleted invoice cannot be
            // cloned.
            if (original == null) return NotFound(new { error = "La factura original no existe o fue eliminada." });

            // Resolver CurrencyID -> CurrencyKey (CHAR(3)) si la tabla engCurrency existe.
            // Sin resultado se queda en "MXN".
            string currencyKey = "MXN";
            // The currency code is looked up only when engCurrency exists and the original has a
            // CurrencyID; otherwise "MXN" is sent.
            if (schemaCurrency && original.CurrencyID != null)
            {
                try
                {
                    // Convert.ToInt64 accepts whatever numeric type the column came back as.
                    long cid = Convert.ToInt64(original.CurrencyID);
                    var ck = await cn.QueryFirstOrDefaultAsync<string>(
                        "SELECT TOP 1 CurrencyKey FROM engCurrency WITH(NOLOCK) WHERE CurrencyID = @cid", new { cid });
                    // An empty or whitespace code is ignored and MXN is kept, so a blank
                    // CurrencyKey never reaches the payload.
                    if (!string.IsNullOrWhiteSpace(ck)) currencyKey = ck!;
                }
                catch (Exception ex)
                {
                    // A failed lookup is logged only at Debug level and does not stop the clone.
                    _logger.LogDebug(ex, "engCurrency lookup fallo (Clonar)");
                }
            }

            // 2. Determinar columnas opcionales leidas por el SELECT (basado en schema)
            var cfdCols = new List<string>
            {
                "MetodoPago", "FormaPago", "Anexo20Ver", "LugarExpedicion"
            };
            // The four base columns are always selected; each optional column is added only when
            // the schema lists it, so on a database with only UsoCFDI the query reads five
            // columns.
            if (schemaCfd.Contains("ReceptorUsoCFDI")) cfdCols.Add("ReceptorUsoCFDI");
            if (schemaCfd.Contains("UsoCFDI")) cfdCols.Add("UsoCFDI");
            if (schemaCfd.Contains("RegimenFiscalReceptor")) cfdCols.Add("RegimenFiscalReceptor");
            if (schemaCfd.Contains("DomicilioFiscalReceptor")) cfdCols.Add("DomicilioFiscalReceptor");
            if (schemaCfd.Contains("Exportacion")) cfdCols.Add("Exportacion");

            // cfd stays null when the row is missing or the query fails, and every later step that
            // uses it checks for null first.
            dynamic? cfd = null;
            try
            {
                // The column list comes only from the fixed names above, never from request input,
                // so the string join builds the statement.
                var sqlCfd = "SELECT " + string.Join(", ", cfdCols) + " FROM docDocumentCFD WITH(NOLOCK) WHERE DocumentID = @documentId";
                cfd = await cn.QueryFirstOrDefaultAsync<dynamic>(sqlCfd, new { documentId });
            }
            catch (Exception ex)
            {
                // A failed read is logged at Debug level and the clone continues, using the
                // customer's data and the defaults instead.
                _logger.LogDebug(ex, "No se pudo leer docDocumentCFD para clonar doc {Id}", documentId);
            }

            // 3. Partidas — leer TODAS las columnas necesarias del SAT desde docDocumentItem
            //    y usar la sub-tabla SAT sólo si existe.
            string itemsSql = schemaCfdItem
                ? @"SELECT
                            di.ProductID, di.Quantity, di.UnitPrice, di.Description, di.ProductKey,
                            ISNULL(di.DiscountPerc, 0) AS DiscountPerc,
                            ISNULL(di.TaxPerc, 0) AS TaxPerc,
                            ISNULL(di.ObjetoImpuesto, '02') AS ObjetoImpuesto,
                            di.Unit, di.ClaveUnidad,
                            ISNULL(sat.ClaveProdServ, p.ClaveProdServ) AS ClaveProdServ,
                            ISNULL(sat.IVAPerc, di.TaxPerc) AS IVAPerc,
                            ISNULL(sat.IEPSPerc, 0) AS IEPSPerc,
                            ISNULL(sat.Descuento, 0) AS Descuento
                        FROM docDocumentItem di WITH(NOLOCK)
                        LEFT JOIN orgProduct p WITH(NOLOCK) ON p.ProductID = di.ProductID
                        LEFT JOIN docDocumentItemCFDiSAT sat WITH(NOLOCK) ON sat.ItemID = di.DocumentItemID
                        WHERE di.DocumentID = @documentId AND di.DeletedOn IS NULL
                        ORDER BY di.LineNumber"
                : @"SELECT
                            di.ProductID, di.Quantity, di.UnitPrice, di.Description, di.ProductKey,
                            ISNULL(di.DiscountPerc, 0) AS DiscountPerc,
                            ISNULL(di.TaxPerc, 0) AS TaxPerc,
                            ISNULL(di.ObjetoImpuesto, '02') AS ObjetoImpuesto,
                            di.Unit, di.ClaveUnidad,
                            p.ClaveProdServ AS ClaveProdServ,
                            ISNULL(di.TaxPerc, 0) AS IVAPerc,
                            0 AS IEPSPerc,
                            0 AS Descuento
                        FROM docDocumentItem di WITH(NOLOCK)
                        LEFT JOIN orgProduct p WITH(NOLOCK) ON p.ProductID = di.ProductID
                        WHERE di.DocumentID = @documentId AND di.DeletedOn IS NULL
                        ORDER BY di.LineNumber";

            // The items are materialized into a list because they are read twice: once for the
            // payload and once when copying the SAT rows by position.
            var items = (await cn.QueryAsync<dynamic>(itemsSql, new { documentId })).ToList();

            // An original with no live items is refused with 400 before anything is sent to the
            // bridge.
            if (items.Count == 0) return BadRequest(new { error = "La factura original no tiene partidas para clonar." });

            // 4. Identificar el cliente
            long nuevoClienteFinal = nuevoClienteId.HasValue && nuevoClienteId.Value > 0
                ? nuevoClienteId.Value
                : (long)original.BusinessEntityID;

            // A null Title cast through dynamic becomes null and then "", so the untitled case
            // below applies.
            string baseTitle = (string)original.Title ?? "";
            // Any " (Copia ...)" suffix from an earlier clone is cut off so the suffixes do not
            // stack: "Renta (Copia A12)" becomes "Renta" and the new title is "Renta (Copia A12)"
            // again when it is cloned from A12.
            int suffix = baseTitle.IndexOf(" (Copia ");
            // The test is greater than 0, so a title that begins with " (Copia " is kept whole and
            // not emptied.
            if (suffix > 0) baseTitle = baseTitle.Substring(0, suffix).Trim();

            // With an empty base title and a FolioPrefix of A with Folio 12, the result is "Copia
            // A12"; a null prefix prints as nothing.
            string nuevoTitulo = !string.IsNullOrEmpty(baseTitle)
                ? $"{baseTitle} (Copia {original.FolioPrefix}{original.Folio})"
                : $"Copia {original.FolioPrefix}{original.Folio}";

            // Datos fiscales del destinatario desde orgCustomer/orgBusinessEntity y, si faltan,
            // desde el docDocumentCFD original. Si el RFC es generico (XAXX010101000 / XEXX010101000)
            // UsoCFDI pasa a S01 y el Regimen a 616.
            string nuevoUso         = "";
            // Regimen and export are filled only from the original CFD row, never from the
            // customer; export starts at "01" and the regimen starts empty.
            string nuevoRegimen     = "";
            string nuevoExportacion = "01";
            string nuevoMetodo      = "";
            string nuevoForma       = "";
            string nuevoRFC         = "";
            // The order of precedence is: the target customer's own defaults, then the original
            // document's CFD row, then the fixed defaults further below.
            try
            {
                // The lookup uses the final target customer, so a clone made for another customer
                // takes that customer's payment and usage defaults and its RFC.
                var custRow = await cn.QueryFirstOrDefaultAsync<dynamic>(@"
                        SELECT cust.MetodoPago, cust.FormaPago, cust.ReceptorUsoCFDI,
                               be.BusinessEntityKey AS Rfc
                        FROM orgCustomer cust WITH(NOLOCK)
                        LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = cust.BusinessEntityID
                        WHERE cust.BusinessEntityID = @cli
                          AND cust.DeletedOn IS NULL", new { cli = nuevoClienteFinal });
                // A customer with no orgCustomer row leaves every value empty and also leaves the
                // RFC empty, so the generic-RFC rules below do not apply to it.
                if (custRow != null)
                {
                    // The "as string" pattern yields "" for a null or non-string value instead of
                    // throwing.
                    string cliMetodo = custRow.MetodoPago as string ?? "";
                    string cliForma  = custRow.FormaPago as string ?? "";
                    string cliUso    = custRow.ReceptorUsoCFDI as string ?? "";
                    nuevoRFC = custRow.Rfc as string ?? "";
                    // Whitespace-only customer values count as missing, so they do not block the
                    // fallback to the CFD row.
                    if (!string.IsNullOrWhiteSpace(cliMetodo)) nuevoMetodo = cliMetodo;
                    if (!string.IsNullOrWhiteSpace(cliForma))  nuevoForma  = cliForma;
                    if (!string.IsNullOrWhiteSpace(cliUso))    nuevoUso    = cliUso;
                }
            }
            catch (Exception ex)
            {
                // A failed customer query is logged at Debug level, and the CFD row and the
                // defaults fill the gap.
                _logger.LogDebug(ex, "Lookup orgCustomer fallo (Clonar)");
            }
            if (cfd != null)
            {
                // Dapper's dynamic rows implement IDictionary<string, object>, which lets
                // TryGetValue cope with columns that this schema did not select.
                var cfdDict = (IDictionary<string, object>)cfd;
                // The CFD row fills only what is still empty; for usage, ReceptorUsoCFDI is tried
                // before UsoCFDI when both are present.
                if (string.IsNullOrEmpty(nuevoMetodo) && cfdDict.TryGetValue("MetodoPago", out var cfdMetodo) && cfdMetodo != null) nuevoMetodo = cfdMetodo.ToString()!;
                if (string.IsNullOrEmpty(nuevoForma) && cfdDict.TryGetValue("FormaPago", out var cfdForma) && cfdForma != null) nuevoForma = cfdForma.ToString()!;
                if (string.IsNullOrEmpty(nuevoUso) && cfdDict.TryGetValue("ReceptorUsoCFDI", out var cfdReceptorUso) && cfdReceptorUso != null) nuevoUso = cfdReceptorUso.ToString()!;
                if (string.IsNullOrEmpty(nuevoUso) && cfdDict.TryGetValue("UsoCFDI", out var cfdUso) && cfdUso != null) nuevoUso = cfdUso.ToString()!;
                // Regimen and export from the original row are taken whenever they are non-null,
                // replacing the initial values.
                if (cfdDict.TryGetValue("RegimenFiscalReceptor", out var cfdRegimen) && cfdRegimen != null) nuevoRegimen = cfdRegimen.ToString()!;
                if (cfdDict.TryGetValue("Exportacion", out var cfdExportacion) && cfdExportacion != null) nuevoExportacion = cfdExportacion.ToString()!;
            }
            // The fixed defaults apply last, only to values still empty after the customer and the
            // CFD row.
            if (string.IsNullOrEmpty(nuevoMetodo)) nuevoMetodo = "PPD";
            if (string.IsNullOrEmpty(nuevoForma))  nuevoForma  = "99";
            if (string.IsNullOrEmpty(nuevoUso))
            {
                // The two RFC values checked here are the ones the code treats as generic; for
                // them the usage becomes S01, and for any other RFC it becomes G03.
                bool generica = string.Equals(nuevoRFC, "XAXX010101000", System.StringComparison.OrdinalIgnoreCase) ||
                                string.Equals(nuevoRFC, "XEXX010101000", System.StringComparison.OrdinalIgnoreCase);
                // An empty RFC is not generic, so a customer without an RFC gets G03.
                nuevoUso = generica ? "S01" : "G03";
            }
            // Regimen 616 is set only for the same generic RFCs; for any other receptor an empty
            // regimen is sent as empty.
            if (string.IsNullOrEmpty(nuevoRegimen) && (string.Equals(nuevoRFC, "XAXX010101000", System.StringComparison.OrdinalIgnoreCase) ||
                                                       string.Equals(nuevoRFC, "XEXX010101000", System.StringComparison.OrdinalIgnoreCase)))
            {
                nuevoRegimen = "616";
            }

            // 6. Construir payload para el Puente C#
            var payload = new
            {
                documentoId     = 0,
                entidadId       = nuevoClienteFinal,
                titulo          = nuevoTitulo,
                comentarios     = (string)original.Comments ?? "",
                referencia      = "",
                moduloID        = (long)original.ModuleID,
                prefijo         = (string)original.FolioPrefix ?? "",
                contactoVentas  = original.SalesRepContactID != null ? (long?)Convert.ToInt64(original.SalesRepContactID) : null,
                depotId         = original.DepotID != null ? (long?)Convert.ToInt64(original.DepotID) : null,
                currencyId      = original.CurrencyID != null ? (long?)Convert.ToInt64(original.CurrencyID) : null,
                moneda          = currencyKey,
                tipoCambio      = original.Rate != null ? Convert.ToDouble(original.Rate) : 1.0,
                descuentoGlobal = Convert.ToDouble(original.DiscountGlobalPerc ?? 0),
                paymentTermId   = original.PaymentTermID != null ? (long?)Convert.ToInt64(original.PaymentTermID) : null,
                metodoPago      = nuevoMetodo,
                formaPago       = nuevoForma,
                usoCFDI         = nuevoUso,
                regimenFiscal   = nuevoRegimen,
                exportacion     = nuevoExportacion,
                partidas        = items.Select(i => new
                {
                    productoId      = (long)(i.ProductID ?? 0L),
                    cantidad        = Convert.ToDouble(i.Quantity ?? 0),
                    precioUnitario  = Convert.ToDouble(i.UnitPrice ?? 0),
                    descripcion     = (string?)(i.Description ?? ""),
                    codigoProducto  = (string?)(i.ProductKey ?? ""),
                    descuentoPerc   = Convert.ToDouble(i.Descuento ?? i.DiscountPerc ?? 0),
                    objetoImp       = (string?)(i.ObjetoImpuesto ?? "02"),
                    claveProdServ   = (string?)(i.ClaveProdServ ?? ""),
                    claveUnidad     = (string?)(i.ClaveUnidad ?? ""),
                    unidad          = (string?)(i.Unit ?? ""),
                    ivaPerc         = Convert.ToDouble(i.IVAPerc ?? 0),
                    iepsPerc        = Convert.ToDouble(i.IEPSPerc ?? 0)
                }).ToList()
            };

            // 7. Enviar al Puente
            using var httpClient = _bridgeFactory.Create();
            // The timeout is five minutes, matching CrearFactura, and is set before the first
            // request.
            httpClient.Timeout = TimeSpan.FromMinutes(5);

            // The property names of the payload, such as entidadId and partidas, are the JSON
            // keys, and they differ from the creation payload's keys.
            var json = JsonSerializer.Serialize(payload);
            var contentPuente = new StringContent(json, Encoding.UTF8, "application/json");

            // Declared before the try so the checks that follow the catch can use them.
            HttpResponseMessage responsePuente;
            string respuestaBruta;
            // The POST and the read of the body share this try, so a slow reply counts as a
            // timeout too.
            try
            {
                // The clone goes to the same bridge path as a new invoice, with a documentoId of
                // 0.
                responsePuente = await httpClient.PostAsync("sdk/generar-factura", contentPuente);
                respuestaBruta = await responsePuente.Content.ReadAsStringAsync();
            }
            catch (TaskCanceledException tce) when (!HttpContext.RequestAborted.IsCancellationRequested)
            {
                // Bridge tarda mucho: reportar 504 con mensaje claro.
                _logger.LogWarning(tce, "Timeout al clonar doc {Id} — bridge no respondió en 5min", documentId);
                // A timeout is reported as 504 only when the incoming request was not aborted, and
                // the message suggests trying again.
                return StatusCode(504, new { success = false, error = $"Timeout: el bridge tardó más de 5 min en clonar el doc {documentId}. Probablemente había otra operación BriteVex en curso. Intenta de nuevo en unos segundos." });
            }

            // A bridge error status is passed on with the raw body, before any attempt to read an
            // id.
            if (!responsePuente.IsSuccessStatusCode)
            {
                // The raw bridge text is placed into the error string unchanged.
                return StatusCode((int)responsePuente.StatusCode, new { error = "Error en el Bridge: " + respuestaBruta });
            }

            // 8) Extraer DocumentID nuevo del JSON de respuesta del bridge.
            long documentIdNuevo = 0;
            // exito starts true, so a reply without a "success" property counts as success as long
            // as an id is found.
            bool exito = true;
            string mensaje = "";
            // A reply that is not an object throws here; the catch leaves the id at 0, which the
            // check below turns into a 400.
            try
            {
                // The raw reply is parsed again later for the final 200, so this parse only pulls
                // out the id, the status and the message.
                var respDoc = JsonSerializer.Deserialize<JsonElement>(respuestaBruta);
                // There is no break, unlike in CrearFactura: for each kind of property the last
                // match wins, so with both "docId":5 and "documentId":9 the result is 9.
                foreach (var prop in respDoc.EnumerateObject())
                {
                    if (prop.Name.Equals("documentId", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("documentID", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("docId", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("newDocumentId", StringComparison.OrdinalIgnoreCase))
                    {
                        // A non-integer id value is skipped, and any earlier integer id is kept.
                        if (prop.Value.TryGetInt64(out var v)) documentIdNuevo = v;
                    }
                    else if (prop.Name.Equals("success", StringComparison.OrdinalIgnoreCase))
                    {
                        // Only a literal JSON false marks a failure; "false" as a string or 0
                        // leaves exito true.
                        if (prop.Value.ValueKind == JsonValueKind.False) exito = false;
                    }
                    else if (prop.Name.Equals("mensaje", StringComparison.OrdinalIgnoreCase) ||
                             prop.Name.Equals("message", StringComparison.OrdinalIgnoreCase) ||
                             prop.Name.Equals("error", StringComparison.OrdinalIgnoreCase))
                    {
                        // Any of mensaje, message or error that holds a string becomes the
                        // message, and the last one in the object is kept.
                        if (prop.Value.ValueKind == JsonValueKind.String) mensaje = prop.Value.GetString() ?? "";
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogDebug(ex, "No se pudo extraer DocumentID nuevo del response del bridge");
            }

            // 8b) Si el bridge reporto fallo (success=false) o no devolvio DocId, propagamos
            //     un error claro al frontend en vez de un OK "exito" falso.
            if (!exito || documentIdNuevo <= 0)
            {
                // The bridge's own text is used when there is any; otherwise a fixed message
                // explains the failure.
                var msgFinal = string.IsNullOrWhiteSpace(mensaje)
                    ? "No se pudo crear la factura clonada en BriteVex."
                    : mensaje;
                // The warning records the original document's id together with the reason the
                // bridge gave.
                _logger.LogWarning("Clonacion factura {Id} rechazada por el bridge: {Msg}", documentId, msgFinal);
                // A false success or a missing or non-positive id returns 400, so the caller never
                // gets a 200 without a usable new id.
                return BadRequest(new { success = false, error = msgFinal });
            }

            // 9) Completar en el clon los campos que el bridge no escribe.
            if (documentIdNuevo > 0)
            {
                // The extra fields are written after the new document exists; if that step fails,
                // the clone remains and the response is still 200.
                try
                {
                    // The original header, its CFD row, the items and the schema flags read
                    // earlier are all passed on, so CompletarClonConCamposExtra runs no schema
                    // checks of its own.
                    await CompletarClonConCamposExtra(documentIdNuevo, original, currencyKey, cfd,
                        items.ToList(), schemaCurrency, schemaCfd, schemaCfdItem);
                }
                catch (Exception ex)
                {
                    // The warning carries the new id, so a clone whose extra fields are incomplete
                    // can be found and corrected by hand.
                    _logger.LogWarning(ex, "Bridge creo el clon doc {NewId} pero el PATCH posterior fallo. El clon puede tener campos incompletos.", documentIdNuevo);
                }
            }

            // The bridge's reply is returned as JSON unchanged, not a new object, so the caller
            // sees the bridge's own field names.
            return Ok(JsonSerializer.Deserialize<object>(respuestaBruta));
        }
        catch (Exception ex)
        {
            // This catch covers the database reads and the payload building; a failure there
            // returns 500 and nothing was sent to the bridge.
            _logger.LogError(ex, "Error al clonar factura {Id}", documentId);
            // Only the message reaches the client, and the full exception stays in the log.
            return StatusCode(500, new { error = ex.Message });
        }
    }

        // ── from Controllers/FacturasSDKController.6.cs
        /// <summary>
        /// Envia la factura timbrada (CFDi) por correo electronico al receptor.
        /// Lee XML y PDF generado del filesystem BriteVex o storage local.
        /// </summary>
        [NonAction]
        public async Task<IActionResult> EnviarEmail(long docId, [FromBody] EnviarEmailFacturaRequest? req, [FromServices] SmtpEmailService emailService)
        {
            // A null body becomes a request with default values, so the recipient, the account and
            // the attachment flags fall back to what that class sets.
            req ??= new EnviarEmailFacturaRequest();
            // Ids of 0 or less are refused before any database work.
            if (docId <= 0) return BadRequest(new { ok = false, error = "docId invalido." });

            try
            {
                // Dapper opens this connection for the first query; it is also reused for the PDF
                // folder query below.
                using var db = new SqlConnection(_connectionString);

                // 1) Buscar factura + datos del cliente contables
                var fac = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT d.DocumentID, d.FolioPrefix, d.Folio, d.BusinessEntityID,
                           d.Total, d.SubTotal, d.DateDocument,
                           cfd.CFDIFolioFiscal AS UUID, cfd.CFDFileXML AS XmlPath, cfd.RFC AS RfcReceptor,
                           b.OfficialName AS Cliente,
                           ISNULL(m.BusinessEntityEmail,'') AS EmailPrincipal,
                           ISNULL(m.MainContactEmail,'') AS EmailContacto
                    FROM docDocument d
                    LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON cfd.DocumentID = d.DocumentID
                    LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON b.BusinessEntityID = d.BusinessEntityID
                    LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON m.BusinessEntityID = d.BusinessEntityID
                    WHERE d.DocumentID = @id AND d.DocumentTypeID = 5", new { id = docId });

                // The 404 names the type filter, because a document that exists but has another
                // type also ends here.
                if (fac == null) return NotFound(new { ok = false, error = $"Factura #{docId} no encontrada (DocumentTypeID=5)." });

                // A missing or blank UUID means the invoice was not stamped, and the action stops
                // with 400 before it looks for a recipient.
                string uuid = ((string?)fac.UUID ?? "").Trim();
                if (string.IsNullOrWhiteSpace(uuid))
                    return BadRequest(new { ok = false, error = "La factura no esta timbrada (sin UUID). Timbrela primero." });

                // 2) Resolver destinatario
                string to = (req.To ?? "").Trim();
                // The recipient comes from the request first, then the entity's main email, then
                // the main contact's email; the first one that is not blank after trimming is
                // used.
                if (string.IsNullOrWhiteSpace(to))
                    to = ((string?)fac.EmailPrincipal ?? "").Trim();
                if (string.IsNullOrWhiteSpace(to))
                    to = ((string?)fac.EmailContacto ?? "").Trim();
                // A 400 results only when all three sources are blank.
                if (string.IsNullOrWhiteSpace(to))
                    return BadRequest(new { ok = false, error = "No hay email destinatario. Captura uno manualmente o registra el correo del cliente en BriteVex." });

                // 3) Resolver cuenta SMTP
                int accountId = req.AccountId;
                // An AccountId of 0 or below picks the first active account in the order
                // GetAccountsAsync returns them.
                if (accountId <= 0)
                {
                    var accs = await emailService.GetAccountsAsync();
                    var defAcc = accs.FirstOrDefault(a => a.IsActive);
                    // With no active account the action stops with 400 before reading any files.
                    if (defAcc == null) return BadRequest(new { ok = false, error = "No hay cuenta SMTP activa configurada. Agrega una en /api/email/accounts." });
                    accountId = defAcc.AccountId;
                }

                // 4) Localizar XML y PDF en filesystem
                string folio = ((string?)fac.FolioPrefix ?? "") + ((object?)fac.Folio?.ToString() ?? "");
                // The XML path stored in the CFD row is the starting point for finding both
                // attachments.
                string xmlPath = ((string?)fac.XmlPath ?? "").Trim();
                // The receptor's RFC is used both in the body of the mail and in the names of the
                // attachments.
                string? rfcRcp = ((string?)fac.RfcReceptor ?? "").Trim();

                // Either array staying null simply leaves that attachment out; only when both are
                // missing does the send stop.
                byte[]? xmlBytes = null;
                byte[]? pdfBytes = null;

                // XML
                if (req.IncluirXml && !string.IsNullOrWhiteSpace(xmlPath))
                {
                    // A missing XML file or a failed read is logged and skipped, so the mail can
                    // still go out with only the PDF.
                    try { if (System.IO.File.Exists(xmlPath)) xmlBytes = await System.IO.File.ReadAllBytesAsync(xmlPath); else _logger.LogWarning("XML path no existe en filesystem para factura {Doc}: {Path}", docId, xmlPath); }
                    catch (Exception exx) { _logger.LogWarning(exx, "Lectura XML fallo para factura {Doc}", docId); }
                }

                // PDF: junto al XML, en rutas de BriteVex o generado desde el HTML
                if (req.IncluirPdf)
                {
                    // The PDF is looked for in three steps, and each runs only if the one before
                    // it found nothing: a sibling file, the configured folders, then conversion of
                    // a sibling HTML.
                    try
                    {
                        // 1) Si XmlPath apunta a un .xml, el .pdf puede estar a lado con el mismo nombre
                        if (!string.IsNullOrWhiteSpace(xmlPath))
                        {
                            // The sibling shares the XML's name, for example C:\cfd\A12.xml gives
                            // C:\cfd\A12.pdf.
                            string sibling = System.IO.Path.ChangeExtension(xmlPath, ".pdf");
                            if (System.IO.File.Exists(sibling)) pdfBytes = await System.IO.File.ReadAllBytesAsync(sibling);
                        }
                        // 2) Buscar en rutas de PDFs configuradas en BriteVex (orgBusinessEntityCFD.CFDDocumentsPath) un .pdf que termine en el folio
                        if (pdfBytes == null)
                        {
                            // DISTINCT and the filter in SQL drop duplicate and empty folder paths
                            // before the scan.
                            var paths = (await db.QueryAsync<string>(
                                "SELECT DISTINCT CFDDocumentsPath FROM orgBusinessEntityCFD WHERE CFDDocumentsPath IS NOT NULL AND CFDDocumentsPath <> ''")).ToList();
                            foreach (var basePath in paths)
                            {
                                // A folder that is missing or cannot be reached is skipped, and
                                // the scan moves to the next one.
                                if (string.IsNullOrWhiteSpace(basePath) || !System.IO.Directory.Exists(basePath)) continue;
                                try
                                {
                                    // Concat is lazy and FirstOrDefault stops at the first hit, so
                                    // with folio A12 the name pattern "*-A12_*.pdf" is searched
                                    // before the broader "*A12*.pdf", and the second one only if
                                    // the first finds nothing.
                                    var candidates = System.IO.Directory.EnumerateFiles(basePath, "*-" + folio + "_*.pdf", System.IO.SearchOption.TopDirectoryOnly)
                                                          .Concat(System.IO.Directory.EnumerateFiles(basePath, "*" + folio + "*.pdf", System.IO.SearchOption.TopDirectoryOnly))
                                                          .FirstOrDefault();
                                    // The extra Exists check covers a file removed between the
                                    // enumeration and the read.
                                    if (!string.IsNullOrEmpty(candidates) && System.IO.File.Exists(candidates))
                                    {
                                        pdfBytes = await System.IO.File.ReadAllBytesAsync(candidates);
                                        // The first folder that gives a match ends the search, so
                                        // folders are tried in the order the query returned them.
                                        break;
                                    }
                                }
                                catch (Exception exx) { _logger.LogDebug(exx, "Scan PDF fallo en {Path}", basePath); }
                            }
                        }
                        // 3) Generar PDF desde HTML con wkhtmltopdf si esta instalado
                        if (pdfBytes == null && !string.IsNullOrWhiteSpace(xmlPath))
                        {
                            // Conversion is tried only when an HTML file with the XML's base name
                            // exists next to it.
                            string htmlSibling = System.IO.Path.ChangeExtension(xmlPath, ".html");
                            if (System.IO.File.Exists(htmlSibling))
                            {
                                // Intentar wkhtmltopdf en varias rutas conocidas
                                string? wkPath = new[] {
                                    @"C:\Compac\ComercialSP\wkhtmltopdf\bin\wkhtmltopdf.exe",
                                    @"C:\Program Files (x86)\Compac\ComercialSP\wkhtmltopdf\bin\wkhtmltopdf.exe",
                                    @"C:\Program Files\Compac\ComercialSP\wkhtmltopdf\bin\wkhtmltopdf.exe"
                                }.FirstOrDefault(System.IO.File.Exists);
                                // The converter is taken from the first of the listed install
                                // paths that exists; if none exists, only a warning is logged.
                                if (!string.IsNullOrEmpty(wkPath))
                                {
                                    try
                                    {
                                        // A fresh GUID in the temp file name keeps two sends of
                                        // the same invoice at once from writing to the same output
                                        // file.
                                        string outPdf = System.IO.Path.Combine(System.IO.Path.GetTempPath(), $"ecp_factura_{docId}_{Guid.NewGuid():N}.pdf");
                                        // The HTML and output paths are quoted, so folders with
                                        // spaces work; local file access lets the HTML load images
                                        // and styles from disk.
                                        var psi = new System.Diagnostics.ProcessStartInfo
                                        {
                                            FileName = wkPath,
                                            Arguments = $"--enable-local-file-access --print-media-type --quiet --page-size A4 \"{htmlSibling}\" \"{outPdf}\"",
                                            UseShellExecute = false,
                                            CreateNoWindow = true,
                                            RedirectStandardError = true,
                                            RedirectStandardOutput = true
                                        };
                                        // Process.Start can return null, and in that case no PDF
                                        // is produced and none is reported here.
                                        using var proc = System.Diagnostics.Process.Start(psi);
                                        if (proc != null)
                                        {
                                            // The wait has no time limit, so the send lasts as
                                            // long as the conversion does.
                                            await proc.WaitForExitAsync();
                                            // Success is judged by whether the output file exists,
                                            // not by the exit code.
                                            if (System.IO.File.Exists(outPdf))
                                            {
                                                pdfBytes = await System.IO.File.ReadAllBytesAsync(outPdf);
                                                // The temp file is deleted right after it is read; a
                                                // failed delete is ignored, because the bytes are
                                                // already in memory.
                                                try { System.IO.File.Delete(outPdf); } catch { }
                                                _logger.LogInformation("PDF generado via wkhtmltopdf para factura {Doc}: {Bytes} bytes", docId, pdfBytes.Length);
                                            }
                                            else
                                            {
                                                // When no file appears, the converter's error output
                                                // is written to the log to show why.
                                                string err = await proc.StandardError.ReadToEndAsync();
                                                _logger.LogWarning("wkhtmltopdf no produjo PDF para factura {Doc}. stderr: {Err}", docId, err);
                                            }
                                        }
                                    }
                                    catch (Exception exw) { _logger.LogWarning(exw, "Conversion wkhtmltopdf fallo para factura {Doc}", docId); }
                                }
                                else
                                {
                                    // The warning names the searched folders, so whoever
                                    // configures the server knows where the converter is expected.
                                    _logger.LogWarning("wkhtmltopdf.exe no encontrado en C:\\Compac\\ComercialSP\\wkhtmltopdf\\bin\\ ni Program Files variantes");
                                }
                            }
                        }
                        // A missing PDF is only logged; the send goes on if the XML is present.
                        if (pdfBytes == null) _logger.LogWarning("PDF no encontrado/generado para factura {Doc} folio {Folio}", docId, folio);
                    }
                    catch (Exception exx) { _logger.LogWarning(exx, "Lectura PDF fallo para factura {Doc}", docId); }
                }

                // 5) Componer cuerpo
                string cliente = ((string?)fac.Cliente ?? "").Trim();
                // Convert.ToDecimal accepts whatever numeric type Total holds, and a null total
                // prints as 0.00.
                decimal total = Convert.ToDecimal((object?)fac.Total ?? 0m);
                // A null date leaves the date cell empty rather than printing a placeholder.
                string fechaFmt = ((DateTime?)fac.DateDocument)?.ToString("dd/MM/yyyy") ?? "";
                // A blank custom message leaves out the highlighted block entirely.
                string customMsg = (req.MensajePersonalizado ?? "").Trim();

                // Every database or request text is HTML-encoded before it enters the body; the
                // total uses N2 in the current culture with a fixed "MXN" label, so 1234.5 shows
                // as $1,234.50 MXN under es-MX.
                string htmlBody = $@"
<div style='font-family: Arial, sans-serif; color: #333; max-width: 600px; margin: 0 auto; border: 1px solid #ccc; border-radius: 8px; overflow: hidden; box-shadow: 0 4px 10px rgba(0,0,0,0.1);'>
    <div style='background-color: #0d6efd; padding: 20px; color: white; text-align: center;'>
        <h2 style='margin: 0;'>Factura CFDi 4.0</h2>
        <p style='margin: 5px 0 0;'>Folio: {System.Net.WebUtility.HtmlEncode(folio)}</p>
    </div>
    <div style='padding: 20px; background-color: #fcfcfc;'>
        <p>Estimado Cliente <strong>{System.Net.WebUtility.HtmlEncode(cliente)}</strong>,</p>
        <p>Le compartimos su comprobante fiscal digital (CFDi) timbrado ante el SAT.</p>
        {(string.IsNullOrEmpty(customMsg) ? "" : "<div style='background: #eef; padding: 15px; border-left: 4px solid #0d6efd; margin-bottom: 15px;'><i>" + System.Net.WebUtility.HtmlEncode(customMsg) + "</i></div>")}
        <table style='width: 100%; border-collapse: collapse; margin-top: 20px; font-size: 14px;'>
            <tr><td style='padding:6px;border-bottom:1px solid #eee;'><b>Receptor:</b></td><td style='padding:6px;border-bottom:1px solid #eee;'>{System.Net.WebUtility.HtmlEncode(cliente)}</td></tr>
            <tr><td style='padding:6px;border-bottom:1px solid #eee;'><b>RFC:</b></td><td style='padding:6px;border-bottom:1px solid #eee;'>{System.Net.WebUtility.HtmlEncode(rfcRcp)}</td></tr>
            <tr><td style='padding:6px;border-bottom:1px solid #eee;'><b>Fecha:</b></td><td style='padding:6px;border-bottom:1px solid #eee;'>{fechaFmt}</td></tr>
            <tr><td style='padding:6px;border-bottom:1px solid #eee;'><b>Folio fiscal (UUID):</b></td><td style='padding:6px;border-bottom:1px solid #eee;font-family:monospace;font-size:11px;'>{System.Net.WebUtility.HtmlEncode(uuid)}</td></tr>
            <tr><td style='padding:6px;'><b>Total:</b></td><td style='padding:6px;font-weight:bold;color:#198754;font-size:18px;'>${total:N2} MXN</td></tr>
        </table>
        <p style='font-size: 12px; color: #777; margin-top: 30px; text-align: center;'>
            Se adjunta el CFDi (XML y/o PDF representado).<br/>
            <i>Mensaje automatico generado por Enlace Comercial Pro. Por favor no responda directamente si este buzon no es monitoreado.</i>
        </p>
    </div>
</div>";

                // Each attachment is a tuple of bytes, file name and MIME type, in the shape
                // SendEmailAsync accepts.
                var attachments = new List<(byte[] data, string fileName, string contentType)>();
                // Both attachments share a base name; for folio A12 and a non-blank RFC they are
                // named CFDi_A12_ followed by the RFC and then .xml or .pdf.
                string baseFn = "CFDi_" + folio;
                if (!string.IsNullOrWhiteSpace(rfcRcp)) baseFn += "_" + rfcRcp;
                // A file that was read but is empty is not attached, the same as a missing one.
                if (xmlBytes != null && xmlBytes.Length > 0) attachments.Add((xmlBytes, baseFn + ".xml", "application/xml"));
                if (pdfBytes != null && pdfBytes.Length > 0) attachments.Add((pdfBytes, baseFn + ".pdf", "application/pdf"));

                // With no attachment the action returns 500 and sends nothing, since the mail
                // states that the CFDI is attached.
                if (attachments.Count == 0)
                    return StatusCode(500, new { ok = false, error = "No se pudo leer XML ni PDF del filesystem BriteVex. Verifique que la factura este timbrada y los archivos existan en docDocumentCFD.CFDFileXML o en orgBusinessEntityCFD.CFDDocumentsPath." });

                // The subject carries the folio and the customer; the plain-text and HTML bodies
                // both go to a single recipient.
                await emailService.SendEmailAsync(
                    accountId,
                    to,
                    "CFDi " + folio + " - " + cliente,
                    "Adjunto su CFDi " + folio + " timbrado ante el SAT.",
                    htmlBody,
                    attachments);

                // The log records how many files were attached, so a mail sent with only the XML
                // or only the PDF shows in the log.
                _logger.LogInformation("Factura {Doc} folio {Folio} enviada por email a {To} (cuenta #{Acc}, {N} adjuntos)", docId, folio, to, accountId, attachments.Count);
                // The reply lists the attachment names, so the caller can see whether the XML, the
                // PDF or both went out.
                return Ok(new { ok = true, to, folio, uuid, accountId, attachmentNames = attachments.Select(a => a.fileName).ToList(), message = $"Factura {folio} enviada por correo a {to}." });
            }
            catch (Exception ex)
            {
                // SMTP and database errors both end here as a 500 with the exception message.
                _logger.LogError(ex, "Fallo al enviar factura {Doc} por email", docId);
                // The ok=false shape matches the earlier 400 replies, so the caller can check one
                // flag for every failure.
                return StatusCode(500, new { ok = false, error = "Error de envio: " + ex.Message });
            }
        }

        // ── from Controllers/FacturasSDKController.4.cs
        #region Clonar Factura

        private async Task CompletarClonConCamposExtra(
            long nuevoDocId,
            dynamic header,
            string currencyCode,
            dynamic? cfdRow,
            List<dynamic> partidasOriginales,
            bool tieneEngCurrency,
            HashSet<string> cfdCols,
            bool tieneItemCFDiSAT)
        {
            // A separate connection is opened for this step, so the outer action's connection is
            // not used for the transaction.
            using var db2 = new SqlConnection(_connectionString);
            await db2.OpenAsync();
            // All the header, CFD, per-item and owner updates run in one transaction, committed
            // only at the end.
            using var tx2 = await db2.BeginTransactionAsync();
            try
            {
                // Each SET clause is paired with a parameter, and only the original's non-null
                // fields are written, so a null field leaves what the bridge wrote in place.
                var headerUpdates = new List<string>();
                var upParams = new DynamicParameters();
                // The "id" parameter is added first, because every update below filters on it.
                upParams.Add("id", nuevoDocId);

                // Each optional header field is converted to the column's type before it is added,
                // for example a numeric id to long.
                if (header.SalesRepContactID != null)
                {
                    headerUpdates.Add("SalesRepContactID = @vend");
                    upParams.Add("vend", Convert.ToInt64(header.SalesRepContactID));
                }
                if (header.DepotID != null)
                {
                    headerUpdates.Add("DepotID = @alm");
                    upParams.Add("alm", Convert.ToInt64(header.DepotID));
                }
                if (header.CurrencyID != null)
                {
                    headerUpdates.Add("CurrencyID = @cur");
                    upParams.Add("cur", Convert.ToInt64(header.CurrencyID));
                }
                // Both Rate and CommercialRate get the original's Rate; the original's
                // CommercialRate is not used.
                if (header.Rate != null)
                {
                    headerUpdates.Add("Rate = @rate");
                    headerUpdates.Add("CommercialRate = @rate");
                    upParams.Add("rate", Convert.ToDecimal(header.Rate));
                }
                if (header.DiscountGlobalPerc != null)
                {
                    headerUpdates.Add("DiscountGlobalPerc = @dgp");
                    upParams.Add("dgp", Convert.ToDecimal(header.DiscountGlobalPerc));
                }
                // Only non-empty comments are copied, so empty ones do not overwrite anything the
                // bridge wrote.
                if (!string.IsNullOrEmpty((string?)header.Comments))
                {
                    headerUpdates.Add("Comments = @cmts");
                    upParams.Add("cmts", (string)header.Comments);
                }

                // With no non-null fields, no UPDATE is run at all, which avoids an UPDATE with an
                // empty SET list.
                if (headerUpdates.Count > 0)
                {
                    var sqlUpd = "UPDATE docDocument SET " + string.Join(", ", headerUpdates) + " WHERE DocumentID = @id";
                    // The update runs inside tx2, so a later failure rolls it back together with
                    // the rest.
                    await db2.ExecuteAsync(sqlUpd, upParams, tx2);
                }

                // ═══ Campos fiscales de docDocumentCFD (Metodo/Forma/Uso/etc) ═══
                // El SDK no propaga CFD a la nueva factura — Metodo/Forma/Uso quedaban vacios.
                // El diag /debug-clon-factura mostro que el GET /documents.svc/{id} tambien
                // devuelve estos campos vacios, asi que la fuente de verdad es la BD.
                long clienteIdClon = Convert.ToInt64(header.BusinessEntityID);

                // 1) Leer el receptor (orgCustomer) y su RFC (orgBusinessEntity)
                var cust = await db2.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT cust.MetodoPago, cust.FormaPago, cust.ReceptorUsoCFDI,
                           be.BusinessEntityKey AS RfcCliente
                    FROM orgCustomer cust WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = cust.BusinessEntityID
                    WHERE cust.BusinessEntityID = @cli", new { cli = clienteIdClon }, tx2);

                // The null-conditional and "as string" pattern give "" for a missing row, a null
                // column or a non-string value.
                string cfdMetodoPago = cust?.MetodoPago as string ?? "";
                string cfdFormaPago  = cust?.FormaPago as string ?? "";
                string cfdUsoCfdi    = cust?.ReceptorUsoCFDI as string ?? "";
                string cfdRfcReceptor= cust?.RfcCliente as string ?? "";
                // Regimen, export, place of issue and annex version start with fixed values and
                // are overwritten from the CFD row when it has them.
                string cfdRegimen    = "";
                string cfdExportacion= "01";
                string cfdLugarExp   = "";
                // The annex version starts at "4.0", so a clone whose original has no CFD row is
                // written as CFDI 4.0.
                string cfdAnexo20    = "4.0";

                // 2) Valores del cfdRow (completan lo que el cliente no trae)
                if (cfdRow != null)
                {
                    // The CFD row fills payment method, form and usage only when the customer left
                    // them empty; for usage, ReceptorUsoCFDI is tried before UsoCFDI.
                    var cfdD = (IDictionary<string, object>)cfdRow;
                    if (string.IsNullOrEmpty(cfdMetodoPago) && cfdD.TryGetValue("MetodoPago", out var v) && v != null) cfdMetodoPago = v.ToString();
                    if (string.IsNullOrEmpty(cfdFormaPago) && cfdD.TryGetValue("FormaPago", out var f) && f != null) cfdFormaPago = f.ToString();
                    if (string.IsNullOrEmpty(cfdUsoCfdi) && cfdD.TryGetValue("ReceptorUsoCFDI", out var u) && u != null) cfdUsoCfdi = u.ToString();
                    if (string.IsNullOrEmpty(cfdUsoCfdi) && cfdD.TryGetValue("UsoCFDI", out var u2) && u2 != null) cfdUsoCfdi = u2.ToString();
                    // Regimen, export, place of issue and annex version are taken from the
                    // original row whenever they are non-null, replacing the starting values.
                    if (cfdD.TryGetValue("RegimenFiscalReceptor", out var r) && r != null) cfdRegimen = r.ToString();
                    if (cfdD.TryGetValue("Exportacion", out var ex) && ex != null) cfdExportacion = ex.ToString();
                    if (cfdD.TryGetValue("LugarExpedicion", out var le) && le != null) cfdLugarExp = le.ToString();
                    if (cfdD.TryGetValue("Anexo20Ver", out var a20) && a20 != null) cfdAnexo20 = a20.ToString();
                }

                // 3) Defaults si sigue vacio — CFDI 4.0 exige estos campos
                if (string.IsNullOrEmpty(cfdMetodoPago)) cfdMetodoPago = "PPD";
                // The same fixed defaults as ClonarFactura apply here to whatever is still empty.
                if (string.IsNullOrEmpty(cfdFormaPago)) cfdFormaPago = "99";
                // An empty usage is chosen by RFC: one of the two generic RFCs gives S01, and any
                // other or an empty RFC gives G03.
                if (string.IsNullOrEmpty(cfdUsoCfdi))
                {
                    // RFC generico publico => S01; otro => G03
                    bool esPublico = string.Equals(cfdRfcReceptor, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                                  || string.Equals(cfdRfcReceptor, "XEXX010101000", StringComparison.OrdinalIgnoreCase);
                    // This mirrors ClonarFactura's rule, so the payload and the CFD row end with
                    // the same usage when they start from the same data.
                    cfdUsoCfdi = esPublico ? "S01" : "G03";
                }
                // Regimen 616 is set only for the generic RFCs; any other receptor keeps an empty
                // regimen, and that regimen is then left out of the statements below.
                if (string.IsNullOrEmpty(cfdRegimen))
                {
                    // Para RFC generico publico, regimen 616
                    if (string.Equals(cfdRfcReceptor, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                     || string.Equals(cfdRfcReceptor, "XEXX010101000", StringComparison.OrdinalIgnoreCase))
                        cfdRegimen = "616";
                }
                // The annex version can still be empty here if the original row held an empty
                // string, so it is reset to "4.0".
                if (string.IsNullOrEmpty(cfdAnexo20)) cfdAnexo20 = "4.0";

                // 4) Verificar si ya existe fila en docDocumentCFD — si no, INSERT
                var existeCfd = await db2.ExecuteScalarAsync<int>(
                    "SELECT COUNT(*) FROM docDocumentCFD WHERE DocumentID = @id",
                    new { id = nuevoDocId }, tx2);

                // With no CFD row for the new document, a full row is inserted; otherwise only the
                // empty columns of the existing row are filled.
                if (existeCfd == 0)
                {
                    // The columns and values are built up as two parallel lists that must stay the
                    // same length and order; FinancialOperationID and TipoComprobanteID are
                    // written as fixed literals.
                    var insCols = new List<string> { "DocumentID", "FinancialOperationID", "RFC", "MetodoPago", "FormaPago", "Anexo20Ver", "TipoComprobanteID" };
                    var insVals = new List<string> { "@id", "0", "@rfc", "@mp", "@fp", "@a20", "1" };
                    var pIns = new DynamicParameters();
                    pIns.Add("id", nuevoDocId);
                    pIns.Add("rfc", cfdRfcReceptor);
                    pIns.Add("mp", cfdMetodoPago);
                    pIns.Add("fp", cfdFormaPago);
                    pIns.Add("a20", cfdAnexo20);

                    // Usage goes into ReceptorUsoCFDI when that column exists, otherwise into
                    // UsoCFDI, and is left out when neither exists.
                    if (cfdCols.Contains("ReceptorUsoCFDI"))
                    {
                        insCols.Add("ReceptorUsoCFDI"); insVals.Add("@uso");
                        pIns.Add("uso", cfdUsoCfdi);
                    }
                    else if (cfdCols.Contains("UsoCFDI"))
                    {
                        insCols.Add("UsoCFDI"); insVals.Add("@uso");
                        pIns.Add("uso", cfdUsoCfdi);
                    }
                    // The regimen is added only when the column exists and the value is not empty,
                    // so an empty regimen is never written.
                    if (cfdCols.Contains("RegimenFiscalReceptor") && !string.IsNullOrEmpty(cfdRegimen))
                    {
                        insCols.Add("RegimenFiscalReceptor"); insVals.Add("@reg");
                        pIns.Add("reg", cfdRegimen);
                    }
                    // Export is always added when the column exists, using "01" unless the
                    // original row held another value.
                    if (cfdCols.Contains("Exportacion"))
                    {
                        insCols.Add("Exportacion"); insVals.Add("@exp");
                        pIns.Add("exp", cfdExportacion);
                    }
                    // The place of issue is added only when the original row gave one and the
                    // column exists.
                    if (!string.IsNullOrEmpty(cfdLugarExp) && cfdCols.Contains("LugarExpedicion"))
                    {
                        insCols.Add("LugarExpedicion"); insVals.Add("@lug");
                        pIns.Add("lug", cfdLugarExp);
                    }

                    // The statement is assembled from fixed column names and parameter names only;
                    // every value travels as a parameter.
                    var sqlIns = $"INSERT INTO docDocumentCFD ({string.Join(", ", insCols)}) VALUES ({string.Join(", ", insVals)})";
                    try
                    {
                        // The insert joins tx2, so a failure here undoes the header update done
                        // earlier.
                        await db2.ExecuteAsync(sqlIns, pIns, tx2);
                        _logger.LogInformation("INSERT docDocumentCFD creado para clon doc {Id} (cliente {Cli}, MP={MP}, FP={FP}, Uso={Uso}, Reg={Reg})",
                            nuevoDocId, clienteIdClon, cfdMetodoPago, cfdFormaPago, cfdUsoCfdi, cfdRegimen);
                    }
                    catch (Exception insEx)
                    {
                        // The generated SQL is logged along with the error, so the exact column
                        // set that failed can be seen.
                        _logger.LogError(insEx, "INSERT docDocumentCFD fallo clon doc {Id}: {Err}. SQL: {Sql}", nuevoDocId, insEx.Message, sqlIns);
                        // Rethrowing sends the error to the outer catch, which rolls back and
                        // passes it on, and ClonarFactura then logs its warning and still returns
                        // 200.
                        throw;
                    }
                }
                else
                {
                    // Ya existe la fila (SDK la creo) — completar los campos criticos vacios
                    var cfdUpdates = new List<string>();
                    // Every SET clause here only fills a column that is null or empty; a value the
                    // bridge already wrote is kept.
                    var uc = new DynamicParameters();
                    uc.Add("id", nuevoDocId);

                    // COALESCE(NULLIF(RFC,''), @rfc) keeps an existing RFC, and both '' and NULL
                    // become @rfc.
                    cfdUpdates.Add("RFC = COALESCE(NULLIF(RFC,''), @rfc)");
                    uc.Add("rfc", cfdRfcReceptor);
                    // The same pattern applies to each fiscal field: a MetodoPago of 'PUE' stays
                    // 'PUE', while an empty one gets the value chosen above.
                    cfdUpdates.Add("MetodoPago = COALESCE(NULLIF(MetodoPago,''), @mp)");
                    uc.Add("mp", cfdMetodoPago);
                    cfdUpdates.Add("FormaPago = COALESCE(NULLIF(FormaPago,''), @fp)");
                    uc.Add("fp", cfdFormaPago);
                    cfdUpdates.Add("Anexo20Ver = COALESCE(NULLIF(Anexo20Ver,''), @a20)");
                    uc.Add("a20", cfdAnexo20);
                    // Usage follows the same column choice as the insert, ReceptorUsoCFDI first
                    // and UsoCFDI second.
                    if (cfdCols.Contains("ReceptorUsoCFDI"))
                    {
                        cfdUpdates.Add("ReceptorUsoCFDI = COALESCE(NULLIF(ReceptorUsoCFDI,''), @uso)");
                        uc.Add("uso", cfdUsoCfdi);
                    }
                    else if (cfdCols.Contains("UsoCFDI"))
                    {
                        cfdUpdates.Add("UsoCFDI = COALESCE(NULLIF(UsoCFDI,''), @uso)");
                        uc.Add("uso", cfdUsoCfdi);
                    }
                    // An empty regimen adds no clause, so the regimen column is left as the bridge
                    // wrote it.
                    if (cfdCols.Contains("RegimenFiscalReceptor") && !string.IsNullOrEmpty(cfdRegimen))
                    {
                        cfdUpdates.Add("RegimenFiscalReceptor = COALESCE(NULLIF(RegimenFiscalReceptor,''), @reg)");
                        uc.Add("reg", cfdRegimen);
                    }
                    // Export is filled only if the column exists and is empty in the row.
                    if (cfdCols.Contains("Exportacion"))
                    {
                        cfdUpdates.Add("Exportacion = COALESCE(NULLIF(Exportacion,''), @exp)");
                        uc.Add("exp", cfdExportacion);
                    }
                    // The place of issue is filled only if the original row gave one and the
                    // column exists.
                    if (!string.IsNullOrEmpty(cfdLugarExp) && cfdCols.Contains("LugarExpedicion"))
                    {
                        cfdUpdates.Add("LugarExpedicion = COALESCE(NULLIF(LugarExpedicion,''), @lug)");
                        uc.Add("lug", cfdLugarExp);
                    }

                    // RFC, payment method, form and annex version are always in the list, so the
                    // SET clause is never empty.
                    var sqlUpd = "UPDATE docDocumentCFD SET " + string.Join(", ", cfdUpdates) + " WHERE DocumentID = @id";
                    try
                    {
                        // The update joins tx2 like the rest of this step.
                        await db2.ExecuteAsync(sqlUpd, uc, tx2);
                    }
                    catch (Exception ex)
                    {
                        // Unlike the insert branch, a failed update is only logged, and the header
                        // and per-item work goes on.
                        _logger.LogWarning(ex, "UPDATE docDocumentCFD parcial fallo clon doc {Id}", nuevoDocId);
                    }
                }

                // Copiar SAT DocumentItemCFDiSAT (ClaveProdServ, ClaveUnidad, ProductID, etc.) por linea.
                if (tieneItemCFDiSAT && partidasOriginales.Count > 0)
                {
                    // Leer las partidas recien creadas por el SDK en orden
                    var nuevasPartidas = (await db2.QueryAsync<dynamic>(
                        "SELECT DocumentItemID, LineNumber FROM docDocumentItem WHERE DocumentID = @id ORDER BY LineNumber",
                        new { id = nuevoDocId }, tx2)).ToList();

                    // New and original items are paired by position, with both lists ordered by
                    // LineNumber; with 3 new items and 2 originals only the first 2 are paired.
                    for (int i = 0; i < Math.Min(nuevasPartidas.Count, partidasOriginales.Count); i++)
                    {
                        // The new item's DocumentItemID is the key the SAT row is written under.
                        var nuevaPartida = nuevasPartidas[i];
                        var origPartida  = partidasOriginales[i];
                        // Convert.ToInt64 accepts whatever integer type the id column returns.
                        long itemId = Convert.ToInt64(nuevaPartida.DocumentItemID);

                        // Each item has its own try, so one item's failure is logged and the other
                        // items are still written.
                        try
                        {
                            // Limpiar filas previas (el SDK podria haberlas creado con default)
                            await db2.ExecuteAsync(
                                "DELETE FROM docDocumentItemCFDiSAT WHERE ItemID = @itemId",
                                new { itemId }, tx2);

                            // The SAT row is written with the original item's values; Importe is
                            // quantity times unit price without discount, for example 2 × 150.00 =
                            // 300.00, and the discount goes into its own column.
                            await db2.ExecuteAsync(@"
                                IF NOT EXISTS (SELECT 1 FROM docDocumentItemCFDiSAT WHERE ItemID = @itemId)
                                BEGIN
                                    SET IDENTITY_INSERT docDocumentItemCFDiSAT ON;
                                    INSERT INTO docDocumentItemCFDiSAT
                                        (ItemID, Cantidad, Unidad, NoIdentificacion, Descripcion, ValorUnitario, Importe,
                                         IVAPerc, IEPSPerc, ProductID, ClaveProdServ, ClaveUnidad, Descuento, ObjetoImpuesto)
                                    VALUES
                                        (@itemId, @qty, @unidad, @clave, @desc, @price, @importe,
                                         @ivaPerc, @iepsPerc, @prodId, @claveProdServ, @claveUnidad, @descuento, @objImp);
                                    SET IDENTITY_INSERT docDocumentItemCFDiSAT OFF;
                                END
                                ELSE
                                BEGIN
                                    UPDATE docDocumentItemCFDiSAT
                                    SET Cantidad=@qty, Unidad=@unidad, NoIdentificacion=@clave, Descripcion=@desc,
                                        ValorUnitario=@price, Importe=@importe, IVAPerc=@ivaPerc, IEPSPerc=@iepsPerc,
                                        ProductID=@prodId, ClaveProdServ=@claveProdServ, ClaveUnidad=@claveUnidad,
                                        Descuento=@descuento, ObjetoImpuesto=@objImp
                                    WHERE ItemID=@itemId;
                                END",
                                new
                                {
                                    itemId,
                                    qty         = Convert.ToDecimal(origPartida.Quantity ?? 0),
                                    unidad      = (string?)origPartida.Unit ?? "",
                                    clave       = (string?)origPartida.ProductKey ?? "",
                                    desc        = (string?)origPartida.Description ?? "",
                                    price       = Convert.ToDecimal(origPartida.UnitPrice ?? 0),
                                    importe     = Convert.ToDecimal(origPartida.Quantity ?? 0) * Convert.ToDecimal(origPartida.UnitPrice ?? 0),
                                    ivaPerc     = Convert.ToDecimal(origPartida.IVAPerc ?? 0),
                                    iepsPerc    = Convert.ToDecimal(origPartida.IEPSPerc ?? 0),
                                    prodId      = Convert.ToInt64(origPartida.ProductID ?? 0L),
                                    claveProdServ = (string?)origPartida.ClaveProdServ ?? "",
                                    claveUnidad   = (string?)origPartida.ClaveUnidad ?? "",
                                    descuento     = Convert.ToDecimal(origPartida.Descuento ?? 0),
                                    objImp        = (string?)origPartida.ObjetoImpuesto ?? "02"
                                }, tx2);
                        }
                        catch (Exception ex)
                        {
                            // The warning names both the new document and the item, so one item
                            // missing its SAT data can be found.
                            _logger.LogWarning(ex, "INSERT docDocumentItemCFDiSAT fallo clon doc {Id} item {Item}", nuevoDocId, itemId);
                        }
                    }
                }

                // OwnedBusinessEntityID / DocRecipientID — el SDK los deja en 0/null y SQL Server
                // los ve como NOT NULL. Ponemos la empresa propia por default,
                // que es lo que el SDK pone cuando se crea desde UI normal.
                try
                {
                    // The owner is set to the first entity flagged IsOwned only when it is null or
                    // 0; DocRecipientID keeps any non-zero value and gets the same entity
                    // otherwise.
                    await db2.ExecuteAsync(@"
                        UPDATE docDocument SET
                            OwnedBusinessEntityID = (SELECT TOP 1 BusinessEntityID FROM orgBusinessEntity WHERE IsOwned = 1),
                            DocRecipientID = COALESCE(NULLIF(DocRecipientID, 0), (SELECT TOP 1 BusinessEntityID FROM orgBusinessEntity WHERE IsOwned = 1))
                        WHERE DocumentID = @id
                          AND (OwnedBusinessEntityID IS NULL OR OwnedBusinessEntityID = 0)",
                        new { id = nuevoDocId }, tx2);
                }
                catch (Exception ex)
                {
                    // A failure here is only logged, and the commit below still runs.
                    _logger.LogWarning(ex, "Fix OwnedBusinessEntityID fallo clon doc {Id}", nuevoDocId);
                }

                // The commit makes the header, CFD and per-item changes visible together.
                await tx2.CommitAsync();
                // This log is written only after a successful commit.
                _logger.LogInformation("Clon doc {Id} completado con campos extra (cabecera + CFDI + partidas SAT + OwnedBE).", nuevoDocId);
            }
            catch
            {
                // Any exception that reaches here rolls back everything written in this step; a
                // failed rollback is swallowed so the original exception is the one rethrown.
                try { await tx2.RollbackAsync(); } catch { }
                // The rethrow reaches ClonarFactura's catch around this call, which logs the new
                // id and returns 200.
                throw;
            }
        }
        #endregion

    }
}
