/*
 * Sends prompts to the Anthropic Messages API and returns the model's text reply. There are three
 * paths: plain text, vision (image or PDF bytes wrapped as base64 content blocks) and structured
 * (the reply is asked for as JSON and then deserialized). Each public method checks the key,
 * builds the request body from dictionaries and anonymous objects, serializes it and passes it to
 * CallApiAsync. CallApiAsync owns retries, maps errors to messages and pulls out the first text
 * block. Failures never throw to the caller: they come back as Spanish warning strings, or as
 * default(T) for structured calls.
 */
using System.Net;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Implementación de IAIService que llama a la API de Anthropic Claude.
/// Usa Claude Haiku por defecto.
/// Soporta mensajes de texto, imágenes y PDF (OCR de facturas) usando la API de visión.
/// </summary>
public class ClaudeService : IAIService
{
    private readonly HttpClient _http;
    private readonly ILogger<ClaudeService> _log;
    private readonly string _apiKey;
    private readonly string _model;
    private readonly int    _maxTokens;

    private const string API_URL    = "https://api.anthropic.com/v1/messages";
    private const string API_VERSION = "2023-06-01";

    /// <summary>
    /// Settings are read once per instance. A missing key becomes an empty string, which the public
    /// methods treat as AI switched off. A MaxTokens value that is missing, non-numeric or not
    /// positive falls back to 8192.
    /// </summary>
    public ClaudeService(HttpClient http, IConfiguration cfg, ILogger<ClaudeService> log)
    {
        _http      = http;
        _log       = log;
        _apiKey    = cfg["Anthropic:ApiKey"] ?? "";
        _model     = cfg["Anthropic:ModelName"] ?? "claude-haiku-4-5-20251001";
        _maxTokens   = int.TryParse(cfg["Anthropic:MaxTokens"], out var mt) && mt > 0 ? mt : 8192;
    }

    // ── Método principal: POST a Anthropic /v1/messages ──────────
    private async Task<string> CallApiAsync(string json, string tipo)
    {
        // On success CallApiAsync returns the first text block, and on an HTTP failure it returns
        // a warning string; tipo only labels log entries. A successful body that is not valid JSON
        // is not caught here and reaches the public callers' catch blocks.
        HttpResponseMessage? resp = null;
        string bodyStr = "";

        // Reintentos de 429/500/529 con backoff exponencial
        for (int retry529 = 0; retry529 < 3; retry529++)
        {
            // The request is rebuilt on every attempt because an HttpRequestMessage cannot be sent
            // twice, and the using disposes it at the end of each iteration.
            using var req = new HttpRequestMessage(HttpMethod.Post, API_URL);
            req.Headers.TryAddWithoutValidation("x-api-key", _apiKey);
            req.Headers.TryAddWithoutValidation("anthropic-version", API_VERSION);
            req.Content = new StringContent(json, Encoding.UTF8, "application/json");

            resp = await _http.SendAsync(req);
            // The body is read before the status is checked so that it is available to the error
            // log and the error parsing below.
            bodyStr = await resp.Content.ReadAsStringAsync();

            // 429/500/529 = saturación — reintentar con backoff (5s, 10s)
            var code = (int)resp.StatusCode;
            // Three attempts at most. After the first busy response it waits 5*2^0 = 5s, after the
            // second 5*2^1 = 10s. After a third 429/500/529 the loop ends without waiting, and
            // resp keeps that failed status for the error branch.
            if (code is 429 or 529 || resp.StatusCode == HttpStatusCode.InternalServerError)
            {
                if (retry529 < 2)
                    await Task.Delay(TimeSpan.FromSeconds(5 * Math.Pow(2, retry529)));
                continue;
            }
            break; // otra respuesta, salir del loop
        }

        if (resp is null) return "⚠️ No se obtuvo respuesta del asistente. Intenta de nuevo en unos segundos.";

        if (!resp.IsSuccessStatusCode)
        {
            // The body is cut to 500 characters so that log entries stay bounded.
            _log.LogError("[ClaudeService] API error en {Tipo}: {Status}. Body: {Body}",
                tipo, resp.StatusCode, bodyStr.Length > 500 ? bodyStr[..500] : bodyStr);

            // Intentar extraer mensaje de error de Anthropic para dar contexto
            string? errMsg = null;
            try
            {
                using var errDoc = JsonDocument.Parse(bodyStr);
                if (errDoc.RootElement.TryGetProperty("error", out var errObj)
                    && errObj.TryGetProperty("message", out var errMsgEl))
                    errMsg = errMsgEl.GetString();
            }
            catch { /* body no-JSON, usar mensaje genérico */ }

            // The provider's message text is checked before the status code, so an
            // authentication-related message wins even on a 401. A 401 without such text gets the
            // next message instead.
            if (errMsg?.Contains("API key", StringComparison.OrdinalIgnoreCase) == true ||
                errMsg?.Contains("authentication", StringComparison.OrdinalIgnoreCase) == true)
                return "⚠️ La API key de Claude no es válida. Verifica la configuración en el servidor.";

            if ((int)resp.StatusCode == 401)
                return "⚠️ API key de IA no autorizada. Contacta al administrador para verificar la configuración.";

            if ((int)resp.StatusCode == 429)
                return "⚠️ Límite de llamadas de IA alcanzado por minuto. Espera 1 minuto e intenta de nuevo.";

            // Any other failure lands here, including a third 500 or 529; it reports the status
            // and, when one was parsed, the provider's message.
            return $"⚠️ El asistente tiene un problema temporal, intenta de nuevo en unos segundos. HTTP {resp.StatusCode}" +
                   (string.IsNullOrWhiteSpace(errMsg) ? "" : $"\nDetalle técnico: {errMsg}");
        }

        // Parsear respuesta: primer bloque de tipo "text" en content
        using var doc = JsonDocument.Parse(bodyStr);
        var root    = doc.RootElement;
        var content = root.GetProperty("content");

        // Only the first block whose type is "text" is returned. Other block types are skipped,
        // and the result is an empty string when there is no text block or its text is null.
        foreach (var block in content.EnumerateArray())
        {
            if (block.TryGetProperty("type", out var blockType)
                && blockType.GetString() == "text")
            {
                return block.GetProperty("text").GetString() ?? "";
            }
        }

        return "";
    }

    // ── GetCompletionAsync: texto puro ───────────────────────────
    public async Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null)
    {
        // The key is checked before any network work, so no request is ever sent with an empty
        // key.
        if (string.IsNullOrWhiteSpace(_apiKey))
        {
            _log.LogWarning("[ClaudeService] API key vacía — IA desactivada");
            return "⚠️ El asistente de IA no está configurado. Contacta al administrador.";
        }
        try
        {
            var body = new Dictionary<string, object>
            {
                ["model"]      = _model,
                ["max_tokens"] = _maxTokens,
                ["messages"]   = new[] { new { role = "user", content = prompt } }
            };
            // The system field is added only when non-blank, so a blank system prompt leaves it
            // out of the JSON entirely.
            if (!string.IsNullOrWhiteSpace(systemPrompt))
                body["system"] = systemPrompt;

            var json = JsonSerializer.Serialize(body);

            return await CallApiAsync(json, "text");
        }
        catch (Exception ex)
        {
            // Exceptions from sending, reading or parsing are logged by message only and turned
            // into IACircuitBreaker.MsgCaido instead of propagating.
            _log.LogError("[ClaudeService] Error inesperado en GetCompletionAsync: {Error}", ex.Message);
            return IACircuitBreaker.MsgCaido;
        }
    }

    // ── GetVisionCompletionAsync: imagen/PDF + texto (OCR facturas) ──
    public async Task<string> GetVisionCompletionAsync(
        string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null)
    {
        if (string.IsNullOrWhiteSpace(_apiKey))
            return "⚠️ El asistente de IA no está configurado. Contacta al administrador.";

        if (imageBytes is null || imageBytes.Length == 0)
            return "⚠️ No se recibió ninguna imagen para analizar.";

        try
        {
            var base64 = Convert.ToBase64String(imageBytes);

            // Mensaje con bloques de contenido (imagen o documento + texto)
            var contentBlocks = new object[]
            {
                new
                {
                    // Any mime type containing "pdf" is sent as a document block; everything else,
                    // including null, goes as an image. A null or blank type is labelled
                    // image/jpeg, so other formats need their real type passed in.
                    type = mimeType != null && mimeType.Contains("pdf") ? "document" : "image",
                    source = new
                    {
                        type       = "base64",
                        media_type = string.IsNullOrWhiteSpace(mimeType) ? "image/jpeg" : mimeType,
                        data       = base64
                    }
                },
                new { type = "text", text = prompt }
            };

            // The message is a Dictionary so that content can hold the mixed object[] of blocks;
            // System.Text.Json writes object-typed elements using their runtime shape.
            var body = new Dictionary<string, object>
            {
                ["model"]      = _model,
                ["max_tokens"] = _maxTokens,
                ["messages"]   = new[]
                {
                    // Anthropic exige que `content` sea array cuando hay imagen (string solo para texto puro)
                    new Dictionary<string, object>
                    {
                        ["role"]    = "user",
                        ["content"] = contentBlocks
                    }
                }
            };

            if (!string.IsNullOrWhiteSpace(systemPrompt))
                body["system"] = systemPrompt;

            var json = JsonSerializer.Serialize(body);
            return await CallApiAsync(json, "vision");
        }
        catch (Exception ex)
        {
            _log.LogError("[ClaudeService] Error en GetVisionCompletionAsync: {Error}", ex.Message);
            return IACircuitBreaker.MsgCaido;
        }
    }

    // ── GetStructuredCompletionAsync: respuesta JSON tipada ──────
    public async Task<T?> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null)
    {
        // The JSON instruction is appended to the user prompt. Warning strings returned by
        // GetCompletionAsync also arrive here and then fail to parse.
        var raw = await GetCompletionAsync(
            prompt + "\nResponde ÚNICAMENTE con JSON válido. Sin markdown, sin backticks.",
            systemPrompt);

        try
        {
            if (string.IsNullOrWhiteSpace(raw))
                return default;

            var trimmed = raw.Trim();
            // Keeps the text from the first '{' to the last '}', which strips surrounding prose or
            // fences: "Claro: {"total": 5} listo" becomes {"total": 5}. Without such a pair, the
            // whole trimmed text is parsed.
            var start   = trimmed.IndexOf('{');
            var end     = trimmed.LastIndexOf('}');
            if (start >= 0 && end > start)
                trimmed = trimmed[start..(end + 1)];

            // Property names match regardless of case and trailing commas are tolerated; the
            // options object is created on each call.
            return JsonSerializer.Deserialize<T>(trimmed,
                new JsonSerializerOptions
                {
                    PropertyNameCaseInsensitive = true,
                    AllowTrailingCommas         = true
                });
        }
        catch (Exception ex)
        {
            // Any parse failure logs the raw reply and returns default, so callers must handle
            // null or default values.
            _log.LogWarning("[ClaudeService] No se pudo parsear respuesta estructurada ({Error}): {Raw}", ex.Message, raw);
            return default;
        }
    }
}
