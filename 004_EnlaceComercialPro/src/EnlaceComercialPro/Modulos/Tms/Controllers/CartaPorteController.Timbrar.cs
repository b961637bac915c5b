/*
 * Exposes three POST endpoints that each open a fresh SqlConnection from the IBC connection string
 * for every database step. preparar-timbrar first checks the goods in the request body against the
 * SAT catalog, then relays the raw body to the bridge client. It either merges catalog errors into
 * the bridge reply or, with autoGeneraCp and a positive documentId, builds and stamps the Carta
 * Porte complement and attaches the outcome. documents returns a normalized list. doc/{documentId}
 * maps a document's non-service lines into merchandise rows and reports counters for skipped or
 * incomplete lines.
 */
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController : ControllerBase
{
    /// <summary>
    /// Valida las mercancías contra el catálogo SAT y reenvía la solicitud de timbrado al bridge.
    /// Con autoGeneraCp y un documentId válido, genera y timbra además el complemento Carta Porte
    /// y lo agrega a la respuesta del bridge.
    /// </summary>
    [HttpPost("preparar-timbrar")]
    public async Task<IActionResult> PreparRar([FromBody] JsonElement body, [FromServices] IConnectionStringAccessor cs)
    {
        // Only a JSON literal true enables the flag; a string "true" or the number 1 leaves it
        // false.
        var autoGeneraCp = body.TryGetProperty("autoGeneraCp", out var ag)
                           && ag.ValueKind == JsonValueKind.True;
        // A missing or non-integer documentId becomes 0, which later skips the complement step
        // because only positive ids qualify.
        var documentIdProp = body.TryGetProperty("documentId", out var idProp) && idProp.TryGetInt64(out var parsedId) ? parsedId : 0L;
        try
        {
            // 1) Validación del catálogo SAT antes de timbrar.
            List<object> erroresSat;
            // A failed catalog check is fatal only in auto mode; otherwise it counts as zero
            // errors and stamping continues.
            try
            {
                using var conn = new SqlConnection(cs.GetConexionIBC());
                erroresSat = await CartaPorteDatos.ValidarCatalogoSatAsync(conn, CartaPorteDatos.LeerMercancias(body));
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Validación de catálogo SAT falló");
                if (autoGeneraCp)
                {
                    return StatusCode(502, new { success = false, saved = false, saveError = "No se pudo validar el catálogo SAT." });
                }
                erroresSat = new List<object>();
            }

            // In auto mode any catalog error stops the request before the bridge is called, so
            // nothing is stamped.
            if (autoGeneraCp && erroresSat.Count > 0)
            {
                return StatusCode(422, new
                {
                    success = false,
                    saved = false,
                    catalogoSat = true,
                    errores = erroresSat,
                    saveError = $"El catálogo SAT reporta {erroresSat.Count} error(es); no se timbró."
                });
            }

            // 2) Timbrado en el bridge.
            using var http = _bridgeFactory.Create();
            // Stamping can be slow, so the timeout is raised to 120 seconds; a timeout throws into
            // the outer catch and is answered with 502.
            http.Timeout = TimeSpan.FromSeconds(120);
            // The caller's body is forwarded verbatim, including autoGeneraCp and documentId.
            var content = new StringContent(body.GetRawText(), Encoding.UTF8, "application/json");
            var nodumResp = await http.PostAsync("preparar-timbrar", content);
            var raw = await nodumResp.Content.ReadAsStringAsync();

            // Errores de catálogo sin autoGeneraCp: se agregan a la respuesta del bridge.
            if (!autoGeneraCp && erroresSat.Count > 0)
            {
                JsonObject conErrores;
                try
                {
                    // An empty reply, a reply that is not an object, or one that fails to parse
                    // becomes an empty object, so the catalog errors can still be returned.
                    conErrores = JsonNode.Parse(string.IsNullOrWhiteSpace(raw) ? "{}" : raw) as JsonObject ?? new JsonObject();
                }
                catch
                {
                    conErrores = new JsonObject();
                }

                // Existing bridge errors are kept and the SAT errors are appended after them; when
                // the property is absent, a new array is attached. Example: bridge errors [a] plus
                // two SAT errors give [a, e1, e2].
                var errores = conErrores["errores"] as JsonArray ?? new JsonArray();
                if (conErrores["errores"] == null)
                {
                    conErrores["errores"] = errores;
                }
                foreach (var error in erroresSat)
                {
                    errores.Add(JsonSerializer.SerializeToNode(error));
                }
                // This branch runs before the bridge status is checked, so even a successful stamp
                // with catalog errors is reported as 422 with success false.
                conErrores["success"] = false;
                conErrores["catalogoSat"] = true;
                return new ContentResult
                {
                    StatusCode = 422,
                    Content = conErrores.ToJsonString(),
                    ContentType = "application/json"
                };
            }

            // A bridge failure is passed through with its own status code and body, and an empty
            // body is replaced by {}.
            if (!nodumResp.IsSuccessStatusCode)
            {
                return new ContentResult
                {
                    StatusCode = (int)nodumResp.StatusCode,
                    Content = string.IsNullOrWhiteSpace(raw) ? "{}" : raw,
                    ContentType = "application/json"
                };
            }

            // Without auto mode or a positive documentId, the bridge reply is returned unchanged.
            if (!autoGeneraCp || documentIdProp <= 0)
            {
                return Content(raw, "application/json");
            }

            // 3) Complemento Carta Porte; una falla no rompe la emisión.
            CartaPorteComplementoCfdi.Resultado result;
            // A complement failure is logged and turned into a failed Resultado, so the stamped
            // bridge reply is still returned with 200.
            try
            {
                using var conn = new SqlConnection(cs.GetConexionIBC());
                result = await CartaPorteComplementoCfdi.ConstruirYTimbrarAsync(conn, documentIdProp, true);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Complemento Carta Porte falló para documentId {DocumentId}", documentIdProp);
                result = new CartaPorteComplementoCfdi.Resultado(false, "No se pudo generar el complemento Carta Porte.", false);
            }

            // A bridge reply that is not valid JSON throws here and is answered by the outer catch
            // with 502.
            var outObj = JsonNode.Parse(string.IsNullOrWhiteSpace(raw) ? "{}" : raw) as JsonObject ?? new JsonObject();
            // The complement outcome goes under complementoCp and replaces any property of that
            // name sent by the bridge.
            outObj["complementoCp"] = new JsonObject
            {
                ["ok"] = result.Ok,
                ["mensaje"] = result.Mensaje
            };

            return Content(outObj.ToJsonString(), "application/json");
        }
        catch (Exception ex)
        {
            // Any unhandled error, including bridge transport failures and timeouts, ends as 502.
            _logger.LogError(ex, "preparar-timbrar bridge handler error");
            return StatusCode(502, new { success = false, error = "Concurrent onApprove operations are running. Please wait for the current operation to complete." });
        }
    }

    /// <summary>
    /// Devuelve los documentos disponibles para autocompletar la Carta Porte.
    /// Una falla devuelve ok:false con la lista vacía.
    /// </summary>
    [HttpPost("documents")]
    public async Task<IActionResult> ListarDocumentos([FromServices] IConnectionStringAccessor cs)
    {
        // Declared outside the try so the catch can return it: it is empty if the query fails, but
        // holds the fetched list if Normalizar throws.
        var docList = new List<object>();
        try
        {
            using var conn = new SqlConnection(cs.GetConexionIBC());
            docList = await conn.ListarDocumentosAsync();
            CartaPorteDatos.Normalizar(docList);

            // Success and failure both answer 200, so callers must check ok.
            return Ok(new { ok = true, items = docList });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "listar-documentos listar-documentosmente");
            return Ok(new { ok = false, items = docList });
        }
    }

    /// <summary>
    /// Convierte las partidas de un documento en mercancías de Carta Porte.
    /// Las partidas de servicio se omiten; se cuentan las que no tienen peso o clave SAT.
    /// </summary>
    [HttpPost("doc/{documentId:long}")]
    public async Task<IActionResult> Obtener([FromRoute] long documentId, [FromServices] IConnectionStringAccessor cs)
    {
        // The route constraint only guarantees a long; zero and negative ids are rejected here
        // with 400.
        if (documentId <= 0)
            return BadRequest(new { ok = false, error = "httpStatus" });
        try
        {
            using var conn = new SqlConnection(cs.GetConexionIBC());
            var h = await conn.ObtenerEncabezadoAsync(documentId);
            // A missing header yields 404 before any lines are read.
            if (h == null)
                return NotFound(new { ok = false, error = "Documento no encontrado" });

            var itens = await conn.ObtenerDocumentoAsync(documentId);

            // totalServ counts skipped service lines, sin0 counts rows whose weight ends at zero,
            // and sinSat counts rows without a product key.
            int totalServ = 0, sin0 = 0, sinSat = 0;
            var list = new List<object>();
            foreach (var it in itens)
            {
                if (it.EsServicio) { totalServ++; }
                else
                {
                    // Output is capped at 500 rows; break ends the loop, so lines after the cap,
                    // services included, are not counted in any total.
                    if (list.Count >= 500)
                        break;

                    var cantidad = it.Cantidad > 0 ? it.Cantidad : 0;
                    // Negative quantities clamp to 0, and weight is quantity times unit weight
                    // rounded to 3 decimals. Example: 4 units at 1.2345 kg give 4.938 kg, while a
                    // zero quantity or unit weight gives 0 and sets faltaPeso.
                    var peso = it.PesoUnitario > 0 ? Math.Round(cantidad * it.PesoUnitario, 3) : 0;
                    var faltaPeso = peso <= 0;
                    var faltaClave = string.IsNullOrWhiteSpace(it.ClaveProdServ);
                    if (faltaPeso) sin0++;
                    if (faltaClave) sinSat++;

                    var mp = (it.MaterialPeligroso ?? "").Trim();
                    // The hazard flag accepts 1, Sí or Si in any case after trimming. Anything
                    // else, null included, counts as not hazardous and blanks the hazard code and
                    // packaging.
                    var matPel = mp == "1"
                                 || mp.Equals("Sí", StringComparison.OrdinalIgnoreCase)
                                 || mp.Equals("Si", StringComparison.OrdinalIgnoreCase);

                    // Negative totals clamp to 0 before rounding to cents.
                    var total = Math.Round(it.Total > 0 ? it.Total : 0, 2);
                    // The currency falls back to MXN when the header value is blank or whitespace.
                    var moneda = string.IsNullOrWhiteSpace(h.Moneda) ? "MXN" : h.Moneda;
                    // A missing unit key defaults to H87; faltaPeso and faltaClave let the client
                    // flag incomplete rows.
                    list.Add(new
                    {
                        bienesTransp = it.ClaveProdServ ?? "",
                        descripcion = it.Descripcion ?? "",
                        cantidad,
                        claveUnidad = string.IsNullOrWhiteSpace(it.ClaveUnidad) ? "H87" : it.ClaveUnidad,
                        unidad = it.Unidad ?? "",
                        pesoEnKg = peso,
                        valorMercancia = total,
                        moneda,
                        materialPeligroso = matPel ? "Sí" : "",
                        cveMaterialPeligroso = matPel ? it.CveMaterialPeligroso ?? "" : "",
                        embalaje = matPel ? it.Embalaje ?? "" : "",
                        faltaPeso,
                        faltaClave
                    });
                }
            }

            // Si el folio ya trae la serie como prefijo se usa tal cual; si no, se antepone la serie.
            var serie = h.Serie ?? "";
            var folioBase = h.Folio ?? "";
            // The comparison ignores case. Example: with serie A, folio A123 stays A123 and folio
            // 123 becomes A123; an empty serie returns the folio unchanged.
            var folio = serie.Length > 0 && folioBase.StartsWith(serie, StringComparison.OrdinalIgnoreCase)
                ? folioBase
                : serie + folioBase;

            // omitidasServicio counts lines left out of mercancias, while sinPeso and sinClave
            // count rows inside it.
            return Ok(new
            {
                ok = true,
                documento = new
                {
                    documentId = h.DocumentId,
                    folio,
                    modulo = h.Modulo ?? "",
                    cliente = h.Cliente ?? "",
                    moneda = h.Moneda ?? "MXN"
                },
                mercancias = list,
                omitidasServicio = totalServ,
                sinPeso = sin0,
                sinClave = sinSat
            });
        }
        catch (Exception ex)
        {
            // Database and mapping errors are logged with the document id and answered with 502.
            _logger.LogError(ex, "items documento-items fase=doc/{DocumentId}", documentId);
            return StatusCode(502, new { ok = false, error = "doc/{DocumentId}" });
        }
    }
}
