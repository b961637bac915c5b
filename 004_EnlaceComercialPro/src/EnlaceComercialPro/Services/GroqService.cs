/*
 * Sends chat prompts to a hosted chat-completions endpoint and returns the first answer's text, or
 * turns that text into a typed object. GetStructuredCompletionAsync appends JSON-only rules to the
 * system prompt, calls GetCompletionAsync, trims the reply to its outermost braces and
 * deserializes it. Failures never throw to callers: the text path returns short error strings and
 * the typed path returns default. Image analysis is stubbed and always answers with a fixed error
 * JSON.
 */
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services;

public class GroqService : IAIService
{
    private readonly HttpClient _httpClient;
    private readonly IConfiguration _config;
    private readonly ILogger<GroqService> _logger;
    /// <summary>
    /// Empty when configuration lacks the key, which makes GetCompletionAsync return an error JSON
    /// instead of calling out.
    /// </summary>
    private readonly string _apiKey;
    private readonly string _model;

    public GroqService(HttpClient httpClient, IConfiguration config, ILogger<GroqService> logger)
    {
        _httpClient = httpClient;
        _config = config;
        _logger = logger;
        _apiKey = _config["Groq:ApiKey"] ?? "";
        _model = _config["Groq:Model"] ?? "llama-3.1-8b-instant";
    }

    /// <summary>
    /// Never contacts any service; it logs a warning and returns a fixed error JSON whatever the
    /// arguments.
    /// </summary>
    public Task<string?> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null)
    {
        _logger.LogWarning("[VisionCompletionAsync] Mateo DEPRECACION-GRO-VISION-NO-CABLEADO-20260428 - invocado pero deshabilitado por ARQ-001. Configurar Vision:ApiKey y reimplementar con Gemini/otro proveedor.");
        return Task.FromResult<string?>("{\"error\": \"vision_not_available\"}");
    }

    public async Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null)
    {
        if (string.IsNullOrEmpty(_apiKey))
        {
            _logger.LogError("[GetCompletionAsync] Mateo Groq API Key no configurada");
            return "{\"error\": \"apikey_not_configured\"}";
        }
        try
        {
            // The first element is null when no system prompt is given; both elements share one
            // anonymous shape so the array can be typed.
            var requestBody = new {
                model = _model,
                messages = new[] {
                    systemPrompt != null ? new { role = "system", content = systemPrompt } : null,
                    new { role = "user", content = prompt }
                },
                temperature = 0.7
            };

            // Only the array with the system entry is sent; with a null system prompt a
            // one-element user array replaces it, so no null message reaches the request.
            var json = JsonSerializer.Serialize(new {
                model = requestBody.model,
                messages = systemPrompt != null ? requestBody.messages : new[] { new { role = "user", content = prompt } },
                temperature = requestBody.temperature
            });

            var content = new StringContent(json, Encoding.UTF8, "application/json");
            const string url = "https://api.groq.com/openai/v1/chat/completions";
            const string logPath = "groq_debug.log";
            // Appends a timestamp and the URL, then the status, to a file in the working directory
            // on every call; the prompt and body are not written.
            File.AppendAllText(logPath, $"=== GROQ REQUEST {DateTime.Now:HH:mm:ss} ===\nURL: {url}\n");
            _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _apiKey);
            var response = await _httpClient.PostAsync(url, content);
          
            var responseContent = await response.Content.ReadAsStringAsync();
            File.AppendAllText(logPath, $"=== GROQ RESPONSE {DateTime.Now:HH:mm:ss} ===\nStatusCode: {response.StatusCode}\n");
          
            if (!response.IsSuccessStatusCode)
            {
                _logger.LogError($"[GetCompletionAsync] Mateo Error en API Groq {response.StatusCode}: {responseContent}");
                // Non-success statuses return a plain message without braces, which the typed path
                // cannot parse and turns into default.
                return $"[GetCompletionAsync] Mateo Error en API Groq {response.StatusCode}";
            }
          
            using var doc = JsonDocument.Parse(responseContent);
            // Reads choices[0].message.content; a missing property or an empty choices array
            // throws and lands in the catch below.
            return doc.RootElement
                .GetProperty("choices")[0]
                .GetProperty("message")
                .GetProperty("content")
                .GetString()!;
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[GetCompletionAsync] Mateo Excepción al obtener respuesta de Groq");
            return "{\"error\": \"exception_occurred\"}";
        }
    }

    /// <summary>
    /// Callers get default, null for reference types, on blank replies, unparsable JSON or the
    /// error JSON returned by GetCompletionAsync.
    /// </summary>
    public async Task<T> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null)
    {
        // Inyectar instrucción JSON-only en el system prompt para evitar que la IA devuelva markdown.
        // Si systemPrompt es null, tomamos el default que espera GetCompletionAsync.
        var base_ = systemPrompt ?? "Eres Genesis, la IA selvozo. Responde siempre en español latino neutro.";
        var jsonInstruction = @" REGLAS DE FORMATO DE RESPUESTA:
- Devuelve ÚNICAMENTE un objeto JSON válido, sin texto antes ni después.
- NO envuelvas el JSON en bloques markdown ini ```json ni ```.
- NO incluyas comentarios ni explicaciones fuera del JSON.
- Todos los strings deben usar dobles comillas.
- Cierra todos los objetos y arrays antes de terminar.";
        var enhancedSystem = base_ + jsonInstruction;

        var response = await GetCompletionAsync(prompt, enhancedSystem);

        try
        {
            if (string.IsNullOrWhiteSpace(response)) return default;
            if (response == "{\"error\": \"apikey_not_configured\"}" || response == "{\"error\": \"exception_occurred\"}") return default;

            // Limpieza defensiva de residuos markdown (por si el modelo ignora la instrucción).
            var cleaned = response.Trim();
            // Example: a reply of ```json {"a":1} ``` keeps only {"a":1}; text without a brace
            // pair passes through unchanged.
            var firstBrace = cleaned.IndexOf('{');
            var lastBrace = cleaned.LastIndexOf('}');
            if (firstBrace != -1 && lastBrace != -1 && lastBrace > firstBrace)
            {
                cleaned = cleaned.Substring(firstBrace, lastBrace - firstBrace + 1);
            }

            // Case-insensitive names let camelCase model output fill PascalCase properties, and
            // trailing commas are tolerated.
            return JsonSerializer.Deserialize<T>(cleaned, new JsonSerializerOptions
            {
                PropertyNameCaseInsensitive = true,
                AllowTrailingCommas = true
            });
        }
        catch (Exception ex)
        {
            // Logs the whole raw reply for diagnosis.
            _logger.LogWarning($"[GetStructuredCompletionAsync] Mateo Error deserializando respuesta de Groq: {ex.Message}. Raw: {response}");
            return default;
        }
    }
}
