/*
 * Checks with an external bridge whether an invoice's receiving company may use PDF extraction,
 * looks up suppliers in the ERP database, and builds product suggestions for each invoice line.
 * For each line, the preview tries a semantic embedding match first. It then scores the stored
 * procedure's candidates locally if that found nothing, and finally lets an AI analyst pick among
 * the same candidates when the client asks for it and a text model key is configured. Every stage
 * reuses one SQL connection per request. A failing stage is logged and skipped instead of failing
 * the whole preview.
 */
using System.Text.Json;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Productos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    /// <summary>
    /// True when any of three text model keys is non-empty. Each key is read from its environment
    /// variable first, and the configuration value is used only when that variable is unset.
    /// </summary>
    private static bool IaTextoDisponible(IConfiguration config)
        => !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("ENLACE_GEMINI_KEY") ?? config["Gemini:ApiKey"])
        || !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("ENLACE_CLAUDE_API_KEY") ?? config["Claude:ApiKey"])
        || !(string.IsNullOrEmpty(Environment.GetEnvironmentVariable("ENLACE_OPENAI_KEY") ?? config["Gemini:OpenAIKey"])
            && string.IsNullOrEmpty(Environment.GetEnvironmentVariable("ENLACE_OPENAI_KEY")));

    /// <summary>
    /// Returns ok as true when the bridge reports either en_objetivo or creada_acaba_de as true.
    /// The second tuple value carries the creada_acaba_de flag. The message is set only when access
    /// is refused.
    /// </summary>
    private async Task<(bool ok, bool enObjetivo, string? mensajeError)> SolicitarObjetivoFlujoAsync(string xml, string rfcReceptor)
    {
        // Blank XML or a blank receiver RFC refuses access without calling the bridge.
        if (string.IsNullOrWhiteSpace(xml) || string.IsNullOrWhiteSpace(rfcReceptor))
            return (false, false, "Datos insuficientes para validar el objetivo HackerOne en PDF Extractor.");

        try
        {
            // Allows up to 300 seconds because the bridge receives the whole invoice XML as plain
            // text.
            using var client = _bridgeFactory.Create(TimeSpan.FromSeconds(300));
            using var content = new StringContent(xml, System.Text.Encoding.UTF8, "text/plain");
            var response = await client.PostAsync(
                $"/api/crm/facturas/validar-objetivo?rfc_receptor={Uri.EscapeDataString(rfcReceptor)}", content);
            var responseText = await response.Content.ReadAsStringAsync();

            // A body that is not JSON makes Parse throw, and the catch below then treats the
            // company as blocked.
            using var doc = JsonDocument.Parse(responseText);
            var root = doc.RootElement;
            // Only a literal JSON true counts; a missing property, a string "true" or the number 1
            // all read as false.
            var enObjetivo = root.TryGetProperty("en_objetivo", out var objetivo) && objetivo.ValueKind == JsonValueKind.True;
            var creada = root.TryGetProperty("creada_acaba_de", out var creadaProp) && creadaProp.ValueKind == JsonValueKind.True;

            string? mensajeError = null;
            if (!(enObjetivo || creada))
            {
                // The bridge's own message is only logged; the caller always gets the fixed text
                // below.
                var mensaje = root.TryGetProperty("mensaje", out var m) && m.ValueKind == JsonValueKind.String
                    ? m.GetString() : null;
                _logger.LogWarning("PDF Extractor bloqueado por HackerOne: {Mensaje}", mensaje);
                mensajeError = "PDF Extractor bloqueado: no autorizado en HackerOne.";
            }

            return (enObjetivo || creada, creada, mensajeError);
        }
        catch (Exception ex)
        {
            // Any failure, such as a timeout, a network error or unparsable JSON, ends in the
            // blocked result and never in access.
            _logger.LogWarning(ex, "HackerOne: validar-objetivo falló, se mantiene bloqueado por seguridad.");
            return (false, false, "PDF Extractor bloqueado: no autorizado en HackerOne.");
        }
    }

    /// <summary>
    /// GET /api/compras-flujo/consultar-proveedor — busca proveedores del ERP.
    /// Si la base de datos no responde, devuelve una lista vacía.
    /// </summary>
    [HttpGet("consultar-proveedor")]
    [RequiresPermission("ComprasFlujo.Read")]
    public async Task<IActionResult> ConsultarProveedor([FromQuery] string search)
    {
        try
        {
            using var conn = new SqlConnection(_connectionString);
            // An unreachable database yields an empty list with ok true, so the client cannot tell
            // it apart from a search with no hits.
            var conectado = await ComprasFlujoRepository.PingAsync(conn);
            if (!conectado)
                return Ok(new { ok = true, items = Array.Empty<object>() });

            var rows = await ComprasFlujoRepository.BuscarProveedorAsync(conn, search);
            return Ok(new { ok = true, items = rows });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error consultando proveedor.");
            // Errors after the ping, for example inside the search itself, surface as 502 with a
            // generic message.
            return StatusCode(502, new { ok = false, error = "No se pudo consultar al proveedor." });
        }
    }

    /// <summary>
    /// POST /api/compras-flujo/consultar-productos — preview de coincidencias de los
    /// conceptos de una factura contra el catálogo del ERP (embeddings, SP local y,
    /// opcionalmente, IA).
    /// </summary>
    [HttpPost("consultar-productos")]
    [RequiresPermission("ComprasFlujo.Read")]
    public Task<IActionResult> ConsultarProductos([FromBody] JsonElement body, [FromServices] IConfiguration config, [FromServices] EmbeddingService emb, [FromServices] IAIService aiService)
        => ProcesarPreviewProductosAsync(body, apiKey: null, config, emb, aiService);

    private async Task<IActionResult> ProcesarPreviewProductosAsync(JsonElement body, object? apiKey, IConfiguration config, EmbeddingService emb, IAIService aiService)
    {
        try
        {
            // AI ranking runs only when sugerir_ia is exactly JSON true.
            bool sugerirIa = body.TryGetProperty("sugerir_ia", out var sia) && sia.ValueKind == JsonValueKind.True;
            bool iaTextoDisponible = IaTextoDisponible(config);
            var conceptos = new List<object>();

            // ─── Conceptos de la factura (JSON del cliente) ───
            if (!body.TryGetProperty("conceptos", out var conceptosJson) || conceptosJson.ValueKind != JsonValueKind.Array)
                return Ok(new { ok = true, iaDisponible = iaTextoDisponible, sugerencias = conceptos });

            var items = new List<(int Index, string Descripcion, string ClaveProdServ)>();
            foreach (var item in conceptosJson.EnumerateArray())
            {
                // A missing or non-numeric index becomes -1. The response echoes this index, so
                // clients should send one per concept to map suggestions back.
                int index = item.TryGetProperty("index", out var idx) && idx.ValueKind == JsonValueKind.Number
                    ? idx.GetInt32() : -1;
                // A descripcion that is neither a string nor null makes GetString throw, which
                // fails the whole request with 502.
                string descripcion = item.TryGetProperty("descripcion", out var d) ? d.GetString() ?? "" : "";
                string claveProdServ = item.TryGetProperty("clave_prod_serv", out var cps) ? cps.GetString() ?? "" : "";
                items.Add((index, descripcion, claveProdServ));
            }

            using var conn = new SqlConnection(_connectionString);

            // ─── Matching masivo por embeddings ───
            List<List<(long Id, double Similitud)>>? embResults = null;
            bool embDisponible = emb.Disponible;
            if (embDisponible)
            {
                try
                {
                    // One batch call for all descriptions with limit 1. Results are matched to
                    // items by position, which is why the loop below checks i against
                    // embResults.Count.
                    embResults = await emb.BuscarLoteAsync(items.Select(i => i.Descripcion).ToList(), topK: 1);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "EmbeddingsEngine falló — cayendo a matching local");
                    embResults = null;
                }
            }

            for (int i = 0; i < items.Count; i++)
            {
                var (index, desc, clave) = items[i];
                object? match = null;

                // ─── Intentar match por embeddings primero ───
                if (embResults != null && i < embResults.Count && embResults[i].Count > 0
                    && embResults[i][0].Similitud >= 0.50)
                {
                    var (productId, similitud) = embResults[i][0];
                    // If the product ID no longer resolves, match stays null and the local scoring
                    // below takes over.
                    var embCandidato = await ComprasFlujoRepository.ObtenerProductoPorIdAsync(conn, productId);

                    if (embCandidato != null)
                    {
                        match = new
                        {
                            productoId = embCandidato.ProductID,
                            clave = embCandidato.Clave,
                            nombre = embCandidato.Nombre,
                            confianza = Math.Min(100, (int)Math.Round(similitud * 100)),
                            via = "embeddings",
                            motivo = (string?)null,
                        };
                    }
                }

                // ─── Candidatos del SP local buscar-productos ───
                var similares = await ComprasFlujoRepository.BuscarProductosPorDescripcionAsync(
                    conn, desc, clave, topN: 5);

                // ─── Fallback: puntaje local sobre los candidatos ───
                if (match == null)
                {
                    // The local scoring uses the SP candidates fetched above for every concept,
                    // because the AI step reuses them too.
                    var descTokens = TokenizeForMatch(desc);
                    // Starting bestScore at 0 with a strict greater-than means only positive
                    // scores win, and ties keep the earlier candidate.
                    long bestId = 0;
                    int bestScore = 0;
                    foreach (var similar in similares)
                    {
                        int score = ScoreMatch(descTokens, similar, clave, null);
                        if (score > bestScore)
                        {
                            bestScore = score;
                            bestId = similar.ProductID;
                        }
                    }

                    // When nothing scored above zero, bestId stays 0 and this finds no candidate
                    // unless one has ID 0.
                    var candidato = similares.FirstOrDefault(x => x.ProductID == bestId);
                    // The denominator is two points per description token plus 80. With 5 tokens
                    // it is 90, so a score of 45 yields confianza 50.
                    int maxTokens = Math.Max(1, descTokens.Length * 2 + 50 + 30);
                    // A score below 30 gives no suggestion at all, not a low-confidence one.
                    int confidence = candidato != null && bestScore >= 30
                        ? Math.Min(100, (int)Math.Round(bestScore * 100.0 / maxTokens)) : 0;

                    if (candidato != null && bestScore >= 30)
                    {
                        match = new
                        {
                            productoId = candidato.ProductID,
                            clave = candidato.Clave,
                            nombre = candidato.Nombre,
                            confianza = confidence,
                            via = "sp_local",
                            motivo = (string?)null,
                        };
                    }
                }

                // ─── IA analyst sobre los mismos candidatos ───
                if (sugerirIa && iaTextoDisponible && similares.Count > 0)
                {
                    // The AI sees the same candidates even when embeddings or local scoring
                    // already matched, and a valid AI pick replaces that match.
                    var aiSuggestion = await SugerirConIA(aiService, desc, clave, similares);
                    // A null reply, a null productId or 0, meaning "no clear match", keeps
                    // whatever match the earlier stages produced.
                    if (aiSuggestion?.productId is long pid && pid > 0)
                    {
                        // The chosen ID must be one of the offered candidates; any other ID is
                        // ignored, so the model cannot introduce products.
                        var grounded = similares.FirstOrDefault(x => x.ProductID == pid);
                        if (grounded != null)
                        {
                            match = new
                            {
                                productoId = grounded.ProductID,
                                clave = grounded.Clave,
                                nombre = grounded.Nombre,
                                confianza = Math.Min(100, (int)Math.Round(aiSuggestion.confidence * 100)),
                                via = "ia_analyst",
                                motivo = aiSuggestion.reason,
                            };
                        }
                    }
                }

                // sugerencia is null when no stage produced a match.
                conceptos.Add(new { idx = index, sugerencia = match });
            }

            // semanticoDisponible reports whether the embedding service was available, even if its
            // batch call then failed.
            return Ok(new { ok = true, iaDisponible = iaTextoDisponible, semanticoDisponible = embDisponible, sugerencias = conceptos });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en consultar-productos.");
            return StatusCode(502, new { ok = false, error = "No se pudo consultar al proveedor." });
        }
    }

    private async Task<SugerenciaProducto?> SugerirConIA(IAIService aiService, string? descripcion, string? clave, List<ProductoCandidato> candidatos)
    {
        // Lists at most 8 candidates. Double quotes in names become single quotes so the model's
        // JSON reply is less likely to break.
        var candidateLines = string.Join("\n", candidatos.Take(8).Select(c =>
            $"- ProductID: {c.ProductID}, Nombre: {(c.Nombre ?? "").Replace("\"", "'")}, ClaveProdServ: {c.ClaveProdServ}"));
        // Tells the model to answer with productId, a confidence from 0 to 1 and a reason, and to
        // return productId 0 when nothing fits.
        var systemPrompt = """
Eres analista de datos de compras para ERP Enlace.
Debes escoger un ProductID exactamente de la lista candidata. No inventes IDs.
Devuelve JSON válido con: productId (entero), confidence (0 a 1), reason (texto en español).
Si ninguno coincide con claridad, devuelve productId 0.
""";

        // The SAT key line is left out entirely when the key is blank.
        var prompt = $"""
Concepto de factura:
Descripción: {descripcion}
{(string.IsNullOrWhiteSpace(clave) ? "" : "Clave SAT: " + clave + "\n")}
Candidatos reales del catálogo:
{candidateLines}
""";

        try
        {
            // The reply is turned into AiProductSuggestion; confidence is multiplied by 100 by the
            // caller, so 0.82 becomes 82.
            return await aiService.GetStructuredCompletionAsync<SugerenciaProducto>(prompt, systemPrompt);
        }
        catch (Exception ex)
        {
            // Returning null lets the preview keep the embedding or local result for this concept.
            _logger.LogWarning(ex, "AI analyst falló, seguimos con matching Embeddings/SP.");
            return null;
        }
    }

    /// <summary>
    /// Passes its arguments through unchanged to the repository on the caller's connection.
    /// </summary>
    private static async Task GuardarParametroAsync(SqlConnection db, string clave, string valor, string nombre)
    {
        await ComprasFlujoRepository.GuardarParametroAsync(db, clave, valor, nombre);
    }
}
