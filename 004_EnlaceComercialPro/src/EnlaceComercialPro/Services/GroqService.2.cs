/*
 * Sends chat-completion requests to the Groq API over HTTP and fits its replies to the IAIService
 * contract. A plain completion builds an optional system message plus the user message, posts them
 * with a bearer key and returns the text of the first choice. A structured completion reuses that
 * call with a JSON-only instruction added, cuts the reply down to its outermost braces and
 * deserializes it. Callers never receive exceptions: the text path returns strings that begin with
 * "Error", and the structured path returns default(T). Image requests are turned down with a fixed
 * message.
 */
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services
{
    public class GroqService : IAIService
    {
        private readonly HttpClient _httpClient;
        private readonly IConfiguration _config;
        private readonly ILogger<GroqService> _logger;
        private readonly string _apiKey;
        private readonly string _model;

        public GroqService(HttpClient httpClient, IConfiguration config, ILogger<GroqService> logger)
        {
            _httpClient = httpClient;
            _config = config;
            _logger = logger;
            // The configured key is passed through SecureConfigService.Decrypt once, here;
            // GetCompletionAsync makes no request when the result is empty.
            _apiKey = SecureConfigService.Decrypt(_config["Groq:ApiKey"] ?? "");
            // This model name is used when Groq:Model is not configured.
            _model = _config["Groq:Model"] ?? "llama-3.3-70b-versatile";
        }

        /// <summary>
        /// No request is sent: the method returns an already completed task that holds the error
        /// text.
        /// </summary>
        public Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null)
        {
            _logger.LogWarning("Groq no soporta Vision. Cambiar AI:Provider a Gemini para usar Vision.");
            return Task.FromResult("Error: Groq no soporta procesamiento de imagenes. Cambia el proveedor a Gemini en Configuracion > Integraciones.");
        }

        public async Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null)
        {
            if (string.IsNullOrEmpty(_apiKey))
            {
                _logger.LogError("API Key de Groq no configurada.");
                return "Error: API Key de Groq no configurada.";
            }

            try
            {
                var url = "https://api.groq.com/openai/v1/chat/completions";
                try { System.IO.File.AppendAllText(@"wwwroot/whatsapp_ai_log.txt", $"\n[DEBUG] Enviando POST a Groq URL: {url}..."); } catch {}
                
                // This is an array of one anonymous type whose system slot is null when there is
                // no systemPrompt; the payload then sends only messages[1], so the null entry is
                // never serialized.
                var messages = new[]
                {
                    systemPrompt != null ? new { role = "system", content = systemPrompt } : null,
                    new { role = "user", content = prompt }
                };

                var payload = new
                {
                    model = _model,
                    messages = systemPrompt != null ? messages : new[] { messages[1] },
                    temperature = 0.7
                };

                var jsonContent = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
                // The bearer key is set on the client's default headers before each post.
                _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _apiKey);

                var response = await _httpClient.PostAsync(url, jsonContent);
                var responseContent = await response.Content.ReadAsStringAsync();
                try { System.IO.File.AppendAllText(@"wwwroot/whatsapp_ai_log.txt", $"\n[DEBUG] Respuesta Groq recibida (Code: {response.StatusCode})"); } catch {}

                // A non-success status goes back to the caller as text with only the status code,
                // and the response body appears only in the log.
                if (!response.IsSuccessStatusCode)
                {
                    _logger.LogError($"Error en la API de Groq: {response.StatusCode} - {responseContent}");
                    return $"Error en la API de Groq: {response.StatusCode}";
                }

                using var doc = JsonDocument.Parse(responseContent);
                // Reads choices[0].message.content. A missing property or an empty choices array
                // throws, and the catch below turns that into an "Error: …" string.
                return doc.RootElement
                    .GetProperty("choices")[0]
                    .GetProperty("message")
                    .GetProperty("content")
                    .GetString()!;
            }
            catch (Exception ex)
            {
                _logger.LogError("Excepción en GroqService: " + ex.Message);
                return "Error: " + ex.Message;
            }
        }

        public async Task<T?> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null)
        {
            // Añadimos instrucciones para que la respuesta sea solo JSON.
            var jsonPrompt = prompt + "\n\nRESPONDE ÚNICAMENTE CON EL OBJETO JSON, SIN MARCADORES DE MARKDOWN NI TEXTO ADICIONAL.";
            // An error string from GetCompletionAsync normally has no braces, so the parse below
            // fails and the method returns default.
            var res = await GetCompletionAsync(jsonPrompt, systemPrompt);
            
            try 
            {
                if (string.IsNullOrEmpty(res)) return default;

                string cleaned = res.Trim();
                
                // Extraer parte interna del json si hay preámbulos
                int jsonStart = cleaned.IndexOf('{');
                int jsonEnd = cleaned.LastIndexOf('}');
                // Keeps the span from the first '{' to the last '}': the reply `Claro: {"a":1}
                // listo` becomes `{"a":1}`. Text without a valid pair of braces is parsed as it
                // is.
                if (jsonStart != -1 && jsonEnd != -1 && jsonEnd > jsonStart)
                {
                    cleaned = cleaned.Substring(jsonStart, jsonEnd - jsonStart + 1);
                }

                // Case-insensitive names and trailing commas let loosely formatted model output
                // still bind to T.
                return JsonSerializer.Deserialize<T>(cleaned, new JsonSerializerOptions
                {
                    PropertyNameCaseInsensitive = true,
                    AllowTrailingCommas = true
                });
            }
            catch (Exception ex)
            {
                _logger.LogError($"Error al deserializar respuesta de Groq: {ex.Message}. Raw response: {res}");
                return default;
            }
        }
    }
}
