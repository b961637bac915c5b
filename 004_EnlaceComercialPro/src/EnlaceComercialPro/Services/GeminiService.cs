/*
 * Sends prompts to the Gemini generateContent REST endpoint over the injected HttpClient and
 * returns the first candidate's text. GetCompletionAsync handles plain text,
 * GetVisionCompletionAsync adds one base64 image part, and GetStructuredCompletionAsync reuses the
 * text path and deserializes the reply as JSON. Failures are not thrown. A missing key, an HTTP
 * error status or any exception comes back as a string starting with "Error", which only the
 * structured path turns into default.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services;

public class GeminiService : IAIService
{
    private readonly HttpClient _httpClient;
    private readonly IConfiguration _config;
    private readonly ILogger<GeminiService> _logger;
    private readonly string _apiKey;
    private readonly string _model;

    public GeminiService(HttpClient httpClient, IConfiguration config, ILogger<GeminiService> logger)
    {
        _httpClient = httpClient;
        _config = config;
        _logger = logger;
        // The configured value goes through SecureConfigService.Decrypt before use, and a missing
        // setting is passed as an empty string. An empty result makes every call return an error
        // string without contacting the API.
        _apiKey = SecureConfigService.Decrypt(_config["Gemini:ApiKey"] ?? "");
        // Si el usuario quiere algo más pesado, se puede cambiar en appsettings.
        _model = _config["Gemini:Model"] ?? "gemini-1.5-flash";
    }

    public async Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null)
    {
        if (string.IsNullOrEmpty(_apiKey))
        {
            _logger.LogError("API Key de Gemini no configurada.");
            return "Error: API Key no configurada.";
        }

        try
        {
            // The model name and key are inserted directly into the URL path and query string.
            var url = $"https://generativelanguage.googleapis.com/v1beta/models/{_model}:generateContent?key={_apiKey}";

            // When systemPrompt is null, the anonymous type still carries system_instruction, and
            // System.Text.Json with default options writes it as null. An empty string is not
            // null, so it is sent as an instruction with empty text.
            var content = new
            {
                contents = new[]
                {
                    new
                    {
                        role = "user",
                        parts = new[] { new { text = prompt } }
                    }
                },
                system_instruction = systemPrompt != null ? new
                {
                    parts = new[] { new { text = systemPrompt } }
                } : null
            };

            var json = JsonSerializer.Serialize(content);
            var requestContent = new StringContent(json, Encoding.UTF8, "application/json");

            // No cancellation token is passed, so only the HttpClient's own timeout limits the
            // request.
            var response = await _httpClient.PostAsync(url, requestContent);
            var responseString = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                // The response body is logged, but the returned string carries only the status
                // code.
                _logger.LogError($"Error en la API de Gemini: {response.StatusCode} - {responseString}");
                return $"Error en la API de Gemini: {response.StatusCode}";
            }

            using var doc = JsonDocument.Parse(responseString);
            // Takes candidates[0].content.parts[0].text and ignores any further candidates or
            // parts. A reply without candidates or parts throws here and comes back through the
            // catch as an error string.
            var text = doc.RootElement
                          .GetProperty("candidates")[0]
                          .GetProperty("content")
                          .GetProperty("parts")[0]
                          .GetProperty("text")
                          .GetString();

            return text!;
        }
        catch (System.Exception ex)
        {
            _logger.LogError("Excepción en GeminiService: " + ex.Message);
            return "Error: " + ex.Message;
        }
    }

    public async Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null)
    {
        if (string.IsNullOrEmpty(_apiKey))
        {
            _logger.LogError("API Key de Gemini no configurada (Vision).");
            return "Error: API Key no configurada.";
        }
        // This check runs before the try, so an empty image returns an error without sending a
        // request.
        if (imageBytes == null || imageBytes.Length == 0)
        {
            return "Error: imagen vacia.";
        }
        // An empty MIME type defaults to image/jpeg. Any other value is sent unchanged.
        if (string.IsNullOrEmpty(mimeType)) mimeType = "image/jpeg";

        try
        {
            var url = $"https://generativelanguage.googleapis.com/v1beta/models/{_model}:generateContent?key={_apiKey}";

            // Payload con texto + inline_data base64
            var parts = new List<Dictionary<string, object?>>
            {
                new Dictionary<string, object?> { { "text", prompt } },
                new Dictionary<string, object?>
                {
                    { "inline_data", new Dictionary<string, object?>
                        {
                            { "mime_type", mimeType },
                            { "data", Convert.ToBase64String(imageBytes) }
                        }
                    }
                }
            };

            // A dictionary lets system_instruction be added only when systemPrompt is non-empty,
            // so the key is left out of the JSON instead of being sent as null.
            var payload = new Dictionary<string, object?>
            {
                { "contents", new[] { new Dictionary<string, object?> { { "role", "user" }, { "parts", parts } } } }
            };

            if (!string.IsNullOrEmpty(systemPrompt))
            {
                payload["system_instruction"] = new Dictionary<string, object?>
                {
                    { "parts", new[] { new Dictionary<string, object?> { { "text", systemPrompt } } } }
                };
            }

            var json = JsonSerializer.Serialize(payload);
            var requestContent = new StringContent(json, Encoding.UTF8, "application/json");

            var response = await _httpClient.PostAsync(url, requestContent);
            var responseString = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                _logger.LogError($"Error en la API de Gemini Vision: {response.StatusCode} - {responseString}");
                // Unlike the text path, the returned error also includes the response body.
                return $"Error en la API de Gemini Vision: {response.StatusCode} - {responseString}";
            }

            using var doc = JsonDocument.Parse(responseString);
            var text = doc.RootElement
                          .GetProperty("candidates")[0]
                          .GetProperty("content")
                          .GetProperty("parts")[0]
                          .GetProperty("text")
                          .GetString();
            return text!;
        }
        catch (System.Exception ex)
        {
            _logger.LogError("Excepcion en GeminiService.GetVisionCompletionAsync: " + ex.Message);
            return "Error: " + ex.Message;
        }
    }
    
    public async Task<T?> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null)
    {
        // The JSON instruction is appended to the user prompt, not to the system prompt.
        var enforcedPrompt = prompt + "\n\nRESPONDE ÚNICAMENTE EN FORMATO JSON VÁLIDO.";
        var rawResponse = await GetCompletionAsync(enforcedPrompt, systemPrompt);
        
        try 
        {
            // Limpiar bloques de código si los hay
            var jsonText = rawResponse.Trim();
            // Strips a leading ```json fence (7 characters) and a trailing ``` fence. For example,
            // ```json\n{"a":1}\n``` becomes \n{"a":1}\n, and the deserializer accepts the
            // surrounding whitespace. A leading fence written as plain ``` is left in place, so
            // deserialization fails and default is returned.
            if (jsonText.StartsWith("```json")) jsonText = jsonText.Substring(7);
            if (jsonText.EndsWith("```")) jsonText = jsonText.Substring(0, jsonText.Length - 3);
            
            // Property names match without regard to case. An error string from GetCompletionAsync
            // is not JSON, so it ends in the catch below, where it is logged and default is
            // returned.
            return JsonSerializer.Deserialize<T>(jsonText, new JsonSerializerOptions { PropertyNameCaseInsensitive = true });
        }
        catch (System.Exception ex)
        {
            _logger.LogError($"Error al deserializar respuesta de Gemini: {ex.Message}. Raw response: {rawResponse}");
            return default;
        }
    }
}
