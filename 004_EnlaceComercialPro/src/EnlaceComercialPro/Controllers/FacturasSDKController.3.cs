using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Extensions.Logging;
using System.Text.Json;
using System.Text;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    // (ImportarXml — endpoint retirado.) Usaba importarDesdeXml con bugs:
    //   - PendingNavFlush NO se crea → guardar() retornaba -1.
    //   - Las partidas quedaban vacías porque el SDK requiere llamar
    //     "mostrarPantallaImportarXml/importarXml + leer DVC + guardar" (flow oficial).
    // El módulo XMLs Recibidos ya cubre el caso para CFDIs producidos por SAT,
    // con el flow oficial completo.
    //
    // Si alguien hace POST a este endpoint, devolvemos 410 Gone con mensaje claro.
    [HttpPost("importar-xml-DEPRECATED-DO-NOT-USE-REMOVED")]
    [RequestSizeLimit(5_000_000)]
    public IActionResult ImportarXml_Removed()
    {
        // Any POST gets 410, whatever the body. RequestSizeLimit still rejects bodies over
        // 5,000,000 bytes before this action runs.
        return StatusCode(410, new { error = "Endpoint retirado. Usa el módulo XMLs Recibidos: /Finanzas/SATXMLRecibidos" });
    }

    // =========================================================================
    // 2. Crear factura con al menos una partida.
    //    Body: { clienteId, titulo?, serie?, comments?, moduleId?, productos[] }
    //    CFDI 4.0 fields con defaults (moneda MXN, tipoCambio 1, metodoPago PPD,
    //    formaPago 99, usoCfdi G03).
    // =========================================================================
    [HttpPost("crear")]
    [EnlaceComercialPro.Filters.Idempotency]
    public async Task<IActionResult> CrearFactura([FromBody] JsonElement body)
    {
        try
        {
            long clienteId = body.TryGetProperty("clienteId", out var cv) && cv.TryGetInt64(out var c) ? c : 0L;
            if (clienteId <= 0) return BadRequest(new { error = "clienteId requerido (>0)." });

            string titulo   = body.TryGetProperty("titulo",   out var tv) && tv.ValueKind == JsonValueKind.String ? tv.GetString() ?? "" : "";
            string serie    = body.TryGetProperty("serie",    out var sv) && sv.ValueKind == JsonValueKind.String ? sv.GetString() ?? "" : "";
            string comments = body.TryGetProperty("comments", out var ov) && ov.ValueKind == JsonValueKind.String ? ov.GetString() ?? "" : "";
            long moduleId   = body.TryGetProperty("moduleId", out var mv) && mv.TryGetInt64(out var m) ? m : 4L;
            // These fallbacks apply only when the field is missing or not a JSON string, including
            // an explicit null. An empty string is kept as "" and does not take the default.
            string metodoPago = body.TryGetProperty("metodoPago", out var mp) && mp.ValueKind == JsonValueKind.String ? mp.GetString() ?? "PPD" : "PPD";
            string formaPago  = body.TryGetProperty("formaPago",  out var fp) && fp.ValueKind == JsonValueKind.String ? fp.GetString() ?? "99" : "99";
            string usoCfdi    = body.TryGetProperty("usoCfdi",    out var uv) && uv.ValueKind == JsonValueKind.String ? uv.GetString() ?? "G03" : "G03";
            // This default does not depend on moneda, so a foreign currency sent without
            // tipoCambio still goes out with 1.0.
            double tipoCambio = body.TryGetProperty("tipoCambio", out var tc) && tc.TryGetDouble(out var t) ? t : 1.0;
            string moneda     = body.TryGetProperty("moneda",     out var md) && md.ValueKind == JsonValueKind.String ? md.GetString() ?? "MXN" : "MXN";

            // Partidas iniciales. Se incluyen en el body que el Bridge pasa a
            // SetCteProv::agregarMovto.
            // Cada partida: { productoId, cantidad, precio, descripcion?, clave?, descuento? }
            var productos = new List<object>();
            // If productos is missing or not an array, the list stays empty and the request is
            // refused with 400 below.
            if (body.TryGetProperty("productos", out var pp) && pp.ValueKind == JsonValueKind.Array)
            {
                foreach (var p in pp.EnumerateArray())
                {
                    long productoId   = p.TryGetProperty("productoId",   out var pq) && pq.TryGetInt64(out var pqv) ? pqv : 0;
                    // No range check is made here. Zero or negative quantity, price, discount or
                    // rates reach the bridge exactly as sent.
                    double cantidad   = p.TryGetProperty("cantidad",     out var ct) && ct.TryGetDouble(out var ctt) ? ctt : 1.0;
                    double precio     = p.TryGetProperty("precio",       out var pr) && pr.TryGetDouble(out var prr) ? prr : 0.0;
                    string descrip    = p.TryGetProperty("descripcion",  out var ds) && ds.ValueKind == JsonValueKind.String ? ds.GetString() ?? "" : "";
                    string clave      = p.TryGetProperty("clave",        out var kv) && kv.ValueKind == JsonValueKind.String ? kv.GetString() ?? "" : "";
                    double descuento  = p.TryGetProperty("descuento",    out var de) && de.TryGetDouble(out var dee) ? dee : 0.0;
                    string objImp     = p.TryGetProperty("objetoImpuesto", out var oi) && oi.ValueKind == JsonValueKind.String ? oi.GetString() ?? "02" : "02";
                    string claveSAT   = p.TryGetProperty("claveProdServ",  out var cs) && cs.ValueKind == JsonValueKind.String ? cs.GetString() ?? "" : "";
                    string claveUnidad= p.TryGetProperty("claveUnidad",    out var cu) && cu.ValueKind == JsonValueKind.String ? cu.GetString() ?? "" : "";
                    string unidad     = p.TryGetProperty("unidad",         out var un) && un.ValueKind == JsonValueKind.String ? un.GetString() ?? "" : "";
                    double tasaIva    = p.TryGetProperty("tasaImpuesto",   out var ti) && ti.TryGetDouble(out var tii) ? tii : 0.0;
                    double tasaIeps   = p.TryGetProperty("tasaIeps",       out var ie) && ie.TryGetDouble(out var iee) ? iee : 0.0;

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

            // The title falls back to "Factura nueva" when it is missing or empty. The other
            // strings go out as received, empty ones included.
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

            // Disposing the client here ends its use with this request. The timeout below applies
            // only to this instance.
            using var client = _bridgeFactory.Create();
            // 5 min concilia warmup + alta. 3 min no alcanzaba si el
            // usuario tenía otra op concurrente en el bridge (modal de Lorlerel
            // bloqueando, otra factura en curso, etc.) → "Tiempo agotado" falso.
            client.Timeout = TimeSpan.FromMinutes(5);

            // No naming policy is set, so the anonymous-type names go out exactly as written,
            // including documentID and clienteId. Renaming a member changes the field the bridge
            // receives.
            var rawJson = JsonSerializer.Serialize(payload);
            var content = new StringContent(rawJson, Encoding.UTF8, "application/json");

            HttpResponseMessage response;
            string raw;
            // The filter on the catch below treats cancellation as a timeout only while the caller
            // is still connected. If the caller disconnects, the exception reaches the outer
            // handler and becomes a 500.
            try
            {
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
                // A 504 does not mean nothing was created, because the bridge may still finish the
                // document. The text names 5 min, so keep it matched to client.Timeout.
                return StatusCode(504, new
                {
                    ok = false,
                    error = "Timeout: el bridge tardó más de 5 min en crear la factura. " +
                            "Probablemente había otra operación BriteVex en curso."
                });
            }

            // The bridge status code is passed through unchanged, with its raw body inside the
            // error text.
            if (!response.IsSuccessStatusCode)
                return StatusCode((int)response.StatusCode, new { error = "Error en el Bridge: " + raw });

            // Extraer el documentId del response para que el frontend pueda aplicar
            // campos CFDI 4.0 via /actualizar. Si no se puede parsear, queda en 0.
            long newDocId = 0L;
            try
            {
                // A root that is not an object makes EnumerateObject throw. The catch below logs
                // it and the id stays 0.
                var jsonEl = System.Text.Json.JsonSerializer.Deserialize<System.Text.Json.JsonElement>(raw);
                foreach (var prop in jsonEl.EnumerateObject())
                {
                    // All names are compared with OrdinalIgnoreCase, so "documentId" and
                    // "documentID" match the same names, and so does "DOCUMENTID".
                    if (prop.Name.Equals("documentId", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("documentID", StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("docId",      StringComparison.OrdinalIgnoreCase) ||
                        prop.Name.Equals("newDocumentId", StringComparison.OrdinalIgnoreCase))
                    {
                        // A matching property whose value is not a number makes TryGetInt64 throw,
                        // so the scan stops there and the id stays 0. Only the first integer match
                        // is used.
                        if (prop.Value.TryGetInt64(out var v)) { newDocId = v; break; }
                    }
                }
            }
            catch (Exception exDoc) { _logger.LogDebug(exDoc, "No se pudo extraer DocumentID del response del bridge"); }

            _logger.LogInformation("[CrearFactura] Bridge creó doc {Id} para cliente {Cli}", newDocId, clienteId);
            // This returns success even when documentId is 0. Callers must treat 0 as "unknown id"
            // and not as a real document. The raw bridge body is passed through for that case.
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
            // ex.Message goes back to the caller as is. This handler also gets a cancellation that
            // came from the caller disconnecting.
            return StatusCode(500, new { error = ex.Message });
        }
    }

    // =========================================================================
    // 10. Clonar factura existente (POST /clonar/{documentId})
    //     Reemplaza el flow VBA legacy "crear XML → modificar → re-importar"
    //     por una operación atómica del bridge:
    //       SDK::editar(id) → ClonarDocumentoEnVistaModificacion() → guardar() →
    //       SDK::cerrarEmpresa
    //     El bridge expone este comportamiento como
    //     POST /api/sdk/documentos/clonar/{id}?nuevoClienteId=N (SdkRoutes.ts ~L2041).
    //
    //     IMPORTANTE — firmado/timbrado se PIERDE al clonar (no se preserva el
    //     UUID SAT del origen). El frontend muestra un confirm modal antes de
    //     llamar a este endpoint para warning explícito.
    //
    //     Notas de plataforma:
    //     - 100% Windows-only (P/Invoke nativo a MGW_SDK.dll via bridge).
    //     - cwd del bridge debe contener DLLs nativas SDK32 (validado al boot).
    //     - La modificación CFDI 4.0 (metodoPago/formaPago/serie) NO es atómica
    //       dentro del clon — Lorlerel copia el objeto CDocumento completo y no
    //       expone las propiedades CFDI 4.0 separadas. El frontend hace follow-up
    //       POST /actualizar con documentID retornado después de clonar.
    // =========================================================================
    [HttpPost("clonar/{documentId}")]
    public async Task<IActionResult> ClonarFactura(long documentId, [FromQuery] long? nuevoClienteId = null)
    {
        // Validación temprana antes de cualquier IO/HTTP.
        if (documentId <= 0)
            return BadRequest(new { error = "documentId inválido (>0)." });

        // An explicit 0 or negative value is rejected rather than treated as absent. Only a
        // missing parameter means the source document's client is kept.
        if (nuevoClienteId.HasValue && nuevoClienteId.Value <= 0)
            return BadRequest(new { error = "nuevoClienteId debe ser >0 cuando se proporciona." });

        try
        {
            // El bridge está expuesto bajo prefijo /api/sdk → /mgw → /documentos
            // (vista verificada en Server/ServidorREST/SdkRoutes.ts L69: app.use('/documentos', ...)).
            // Construimos query string opcional con nuevoClienteId.
            var path = $"/mgw/documentos/clonar/{documentId}";
            // The value is a long, so it needs no URL escaping.
            if (nuevoClienteId.HasValue)
                path += $"?nuevoClienteId={nuevoClienteId.Value}";

            // El _bridgeFactory.Create() ya aplica el headers x-api-key y x-bridge-key
            // (configurados desde appsettings.json del DevOps UI). NO duplicar acá.
            using var client = _bridgeFactory.Create();
            // Timeout extendido: el bridge hace warmup + clonar + guardar, típicamente
            // ~3-8s pero puede demorar si el SDK está ocupado (rebuild de índices).
            client.Timeout = TimeSpan.FromMinutes(3);

            // PostAsync con cadena vacía como body — el endpoint del bridge solo
            // lee params de URL/query, no necesita body JSON.
            var response = await client.PostAsync(path,
                new StringContent("", Encoding.UTF8, "application/json"));

            // The body is read before the status check so that every error response can include
            // the bridge text.
            var raw = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                // Mapeo amigable de errores conocidos del bridge a HTTP status correcto.
                if ((int)response.StatusCode == 404)
                    return NotFound(new { error = $"Documento #{documentId} no existe en la empresa configurada.", bridge = raw });
                // 409 and 422 keep the bridge status but share one message. The exact cause is
                // only in the bridge field.
                if ((int)response.StatusCode == 409 || (int)response.StatusCode == 422)
                {
                    // 409 = EFACTURA bloqueado o estado no éditable.
                    // 422 = entidad referenciada no existe (cliente, producto, etc.).
                    return StatusCode((int)response.StatusCode, new { error = "El SDK rechazó el clon (factura bloqueada/cancelada o cliente inválido).", bridge = raw });
                }
                return StatusCode((int)response.StatusCode, new { error = "Error en el Bridge al clonar factura.", bridge = raw });
            }

            // Parsear response del bridge — formato esperado:
            // { ok: true, documentIdNuevo: 456, mensaje: "Factura clonada correctamente", source: 123, destination: 0 }
            long newDocId = 0L;
            string msg = "Factura clonada correctamente";
            try
            {
                using var jsonDoc = JsonDocument.Parse(raw);
                var root = jsonDoc.RootElement;

                // The ValueKind check keeps TryGetInt64 from throwing on non-numeric values.
                // documentIdNuevo wins over documentId. Names match case-sensitively here, unlike
                // in CrearFactura.
                if (root.TryGetProperty("documentIdNuevo", out var nd) && nd.ValueKind == JsonValueKind.Number && nd.TryGetInt64(out var ndv))
                    newDocId = ndv;
                else if (root.TryGetProperty("documentId", out var d2) && d2.ValueKind == JsonValueKind.Number && d2.TryGetInt64(out var d2v))
                    // Fallback: bridge devuelve documentId en alguna variante documentada.
                    newDocId = d2v;

                if (root.TryGetProperty("mensaje", out var mv) && mv.ValueKind == JsonValueKind.String)
                    msg = mv.GetString() ?? msg;
            }
            catch (Exception exParse)
            {
                // If parsing fails, the call is still reported as success, with documentId 0 and
                // the default message.
                _logger.LogWarning(exParse, "No se pudo parsear response del bridge al clonar — devolviendo body crudo");
            }

            _logger.LogInformation("[ClonarFactura] Bridge clonó doc origen {SourceId} → doc nuevo {NewId} (cliente={ClienteHint})",
                documentId, newDocId, nuevoClienteId?.ToString() ?? "N/A");

            return Ok(new
            {
                ok = true,
                documentId = newDocId,
                sourceDocId = documentId,
                mensaje = msg,
                bridge = raw,
                advertencia = "El CFDI clonado NO heriencia el UUID/sello SAT — requiere re-firmado/timbrado al finalizar."
            });
        }
        catch (TaskCanceledException ex) when (!HttpContext.RequestAborted.IsCancellationRequested)
        {
            // This is reached only when the HttpClient timeout fired while the caller was still
            // connected. The text names 3 min, so keep it matched to client.Timeout.
            _logger.LogWarning(ex, "Timeout (>3min) al clonar factura {Id}", documentId);
            return StatusCode(504, new
            {
                error = "Timeout: el bridge tardó más de 3 min en clonar la factura. Puede haber otra operación BriteVex concurrente. Verifica en SAT XML Recibidos antes de reintentar.",
                sourceDocId = documentId
            });
        }
        catch (HttpRequestException ex)
        {
            // Connection-level failures land here as 502. Timeouts never do, because
            // TaskCanceledException is not an HttpRequestException and is handled above.
            _logger.LogError(ex, "Bridge no alcanzable al clonar factura {Id}", documentId);
            return StatusCode(502, new
            {
                error = "No se pudo contactar al bridge SDK. Verifica que la API C# (ServidorSQL.exe :4175) esté corriendo.",
                sourceDocId = documentId
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al clonar factura {Id}", documentId);
            return StatusCode(500, new { error = ex.Message, sourceDocId = documentId });
        }
    }
}
