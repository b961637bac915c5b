/*
 * Receives WhatsApp webhook payloads, turns each text, button or image message into a text prompt,
 * and answers it through an AI completion service. For each message it finds the sender in SQL
 * Server by phone suffix, reads a product name from that customer's latest matching invoice line,
 * loads the last ten history rows, stores the incoming text, and builds a system prompt from all
 * of it. The structured reply is saved to history, may then create a Google Calendar event or an
 * order row, and is sent back through the WhatsApp Cloud API as plain text or as reply buttons.
 * All database work for one message shares one connection whose string comes from the company
 * context, and both senders share the injected HttpClient and the configured token.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Services;

public class WhatsAppAIService : IWhatsAppAIService
{
    private readonly IConfiguration _config;
    private readonly ILogger<WhatsAppAIService> _logger;
    private readonly HttpClient _httpClient;
    private readonly IAIService _aiService;
    private readonly IGoogleCalendarService _calendar;
    /// <summary>
    /// Read once in the constructor; a missing key becomes an empty string, which both senders
    /// treat as incomplete configuration and refuse to send.
    /// </summary>
    private readonly string? _token;
    private readonly string? _phoneNumberId;
    private readonly ICompanyContext _companyContext;
    
    /// <summary>
    /// Evaluated on every access, so each message uses whatever connection string the company
    /// context reports at that moment.
    /// </summary>
    private string _connectionString => _companyContext.ConnectionString;

    public WhatsAppAIService(
        IConfiguration config, 
        ILogger<WhatsAppAIService> logger, 
        HttpClient httpClient,
        IAIService aiService,
        IGoogleCalendarService calendar,
        ICompanyContext companyContext)
    {
        _config = config;
        _logger = logger;
        _httpClient = httpClient;
        _aiService = aiService;
        _calendar = calendar;
        _token = _config["WhatsApp:Token"] ?? "";
        _phoneNumberId = _config["WhatsApp:PhoneNumberID"] ?? "";
        _companyContext = companyContext;
    }

    /// <summary>
    /// Walks entry, then changes, then value.messages, skipping any level that lacks the expected
    /// property instead of failing. Messages are handled one after another, each awaited before the
    /// next. Any exception stops the rest of the payload and is logged, not rethrown, so the caller
    /// never sees it.
    /// </summary>
    public async Task HandleIncomingWebHookAsync(JsonElement root)
    {
        try
        {
            if (!root.TryGetProperty("entry", out var entries)) return;

            foreach (var entry in entries.EnumerateArray())
            {
                if (!entry.TryGetProperty("changes", out var changes)) continue;

                foreach (var change in changes.EnumerateArray())
                {
                    if (!change.TryGetProperty("value", out var value) || !value.TryGetProperty("messages", out var messages)) continue;

                    foreach (var msg in messages.EnumerateArray())
                    {
                        // GetProperty throws when "from" or "type" is absent; that lands in the
                        // outer catch and ends processing of the whole payload.
                        var from = msg.GetProperty("from").GetString() ?? "";
                        var type = msg.GetProperty("type").GetString() ?? "";

                        // Message types other than text, interactive and image get no reply at
                        // all.
                        if (type == "text")
                        {
                            var body = msg.GetProperty("text").GetProperty("body").GetString() ?? "";
                            await ProcessUserMessageWithAI(from, body);
                        }
                        else if (type == "interactive")
                        {
                            // An interactive message without a button_reply object throws here and
                            // ends processing through the outer catch.
                            var buttonId = msg.GetProperty("interactive").GetProperty("button_reply").GetProperty("id").GetString() ?? "";
                            var title = msg.GetProperty("interactive").GetProperty("button_reply").GetProperty("title").GetString() ?? "";
                            _logger.LogInformation($"[AI] El usuario {from} pulsó botón: {title} ({buttonId})");
                            
                            // Only the button title reaches the AI, wrapped in a bracketed marker;
                            // the button id is logged but not forwarded.
                            await ProcessUserMessageWithAI(from, $"[BOTÓN PULSADO: {title}]");
                        }
                        else if (type == "image")
                        {
                            // Imagen recibida.
                            string captionImage = "";
                            // The caption is optional; the empty catch leaves an empty string when
                            // the image has none.
                            try { captionImage = msg.GetProperty("image").GetProperty("caption").GetString() ?? ""; } catch {}
                            
                            await ProcessUserMessageWithAI(from, $"[EL USUARIO ENVIÓ UNA FOTO/IMAGEN DE ERROR. CAPTION: {captionImage}]");
                        }
                    }
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogError("Error al procesar webhook de WhatsApp (AI): " + ex.Message);
            try {
                // Writes the full exception text to a relative file path; the nested try keeps a
                // file error from escaping the catch block.
                System.IO.File.AppendAllText("whatsapp_ai_log.txt", $"\n[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] [CRASH INTERNO]:\n{ex.ToString()}\n");
            } catch {}
        }
    }

        /// <summary>
        /// Order matters here: history is read before the current message is inserted, so the
        /// prompt's history holds only earlier turns while the new text goes separately as the user
        /// content.
        /// </summary>
        private async Task ProcessUserMessageWithAI(string from, string body)
        {
            _logger.LogInformation($"[AI] Procesando mensaje de {from}: {body}");

            // Dapper opens this closed connection for each call and closes it again, so the same
            // instance serves every query below.
            using var db = new SqlConnection(_connectionString);

            // 1. OBTENER CONTEXTO: Si el cliente ya existe en el sistema
            var normalizedPhone = from.Replace("+", "").Trim();
            // Example: "+5216561234567" becomes "5216561234567" and then "526561234567"; unlike
            // the senders, no length check is applied here.
            if (normalizedPhone.StartsWith("521")) normalizedPhone = "52" + normalizedPhone.Substring(3);

        // The leading % matches any stored phone or username that ends with the normalized number;
        // with TOP 1 and no ORDER BY, which row wins among several matches is not fixed.
        var userRecord = await db.QueryFirstOrDefaultAsync<dynamic>(
            @"SELECT TOP 1 u.BusinessEntityID, u.NombreCompleto, b.OfficialName as Empresa
              FROM ECP_Usuarios u 
              LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON u.BusinessEntityID = b.BusinessEntityID
              WHERE u.Telefono LIKE @Phone OR u.Usuario LIKE @Phone", 
            new { Phone = $"%{normalizedPhone}" });

        // An unknown sender yields a null record, so every field falls back to its default and
        // clienteId stays null, which later blocks the profile lookup and order creation.
        string nombreCliente = (string?)userRecord?.NombreCompleto ?? "Desconocido";
        string empresaCliente = (string?)userRecord?.Empresa ?? "Desconocida";
        int? clienteId = (int?)userRecord?.BusinessEntityID;
        string sistemaCliente = "BriteVex"; // Default fallback

        // PERFIL DINÁMICO
        if (clienteId != null)
        {
            // Any failure of the profile lookup is swallowed, leaving the default system name in
            // place.
            try
            {
                // Check rápido de productos contratados en la última factura
                var perfilQuery = @"
                        SELECT TOP 1 p.ProductName 
                        FROM docDocument doc WITH(NOLOCK)
                        INNER JOIN docDocumentItem d WITH(NOLOCK) ON doc.DocumentID = d.DocumentID
                        INNER JOIN orgProduct p WITH(NOLOCK) ON d.ProductID = p.ProductID
                        WHERE doc.BusinessEntityID = @clienteId AND (p.ProductName LIKE '%Contabilidad%' OR p.ProductName LIKE '%Comercial%' OR p.ProductName LIKE '%Nóminas%')
                        ORDER BY doc.DocumentDate DESC";
                // Returns the product name from the most recent document whose lines contain a
                // product matching one of the three keywords.
                var sys = await db.QueryFirstOrDefaultAsync<string>(perfilQuery, new { clienteId });
                if (!string.IsNullOrEmpty(sys)) sistemaCliente = sys;
            }
            catch {}
        }

        // 2. RECUPERAR HISTORIAL (Memoria de corto plazo en BD)
        var historyRows = await db.QueryAsync(
            @"SELECT TOP 10 Role, Content FROM WhatsAppAI_History 
              WHERE PhoneNumber = @from ORDER BY Timestamp DESC",
            new { from });
        
        // Rows arrive newest first; Reverse restores chronological order, so rows from 10:05,
        // 10:03 and 10:01 become lines for 10:01, 10:03 and 10:05, each shaped "USER: text" or
        // "ASSISTANT: text".
        var historyText = string.Join("\n", historyRows.Reverse().Select(h => $"{h.Role.ToUpper()}: {h.Content}"));

        // 3. GUARDAR MENSAJE DEL USUARIO
        await db.ExecuteAsync(
            "INSERT INTO WhatsAppAI_History (PhoneNumber, Role, Content) VALUES (@from, 'user', @body)",
            new { from, body });

        // The date and time come from the server clock and current culture. The doubled quotes and
        // braces are escapes of the verbatim interpolated string, and the JSON keys requested here
        // (intent, reply, date, time, reason, planta, items, buttons) are the ones the code below
        // reads.
        var systemPrompt = $@"# ROL: Experto en Soporte Técnico de ""Enlace Comercial Pro""
Eres el Asistente Inteligente de Soporte Técnico de ""Enlace Comercial Pro"" (software que conecta con BriteVex). 
Atiendes a empresas, maquiladoras y negocios en Ciudad Juárez. 
Tu tono debe ser amable, profesional, resolutivo y muy directo. No suenes como un robot.

=========================================
CONTEXTO DEL CLIENTE (Datos obtenidos del sistema):
- Nombre del Cliente: {(string.IsNullOrEmpty(nombreCliente) ? "Desconocido" : nombreCliente)}
- Empresa: {(string.IsNullOrEmpty(empresaCliente) ? "Desconocida" : empresaCliente)}
- Sistema Contratado: {(string.IsNullOrEmpty(sistemaCliente) ? "Desconocido" : sistemaCliente)}
=========================================

REGLAS DE SALUDO Y PERSONALIZACIÓN:
1. SI EL CLIENTE ES CONOCIDO: Salúdalo por su nombre y menciona su empresa. ABSTENTE de pedir nombre/empresa si ya los tienes.
2. SI ES EL PRIMER MENSAJE: Preséntate brevemente.
3. CERO REPETICIONES: No vuelvas a presentarte ni a pedir datos que ya se discutieron en el historial.

=========================================
BASE DE CONOCIMIENTO TÉCNICO (Soluciones directas):
-----------------------------------------
A) ERROR 9020 / SERVIDOR DE LICENCIAS:
   - Explicación: El servicio de licencias de BriteVex no responde.
   - Solución 1: Abrir 'services.msc' y REINICIAR el servicio ""Servidor de Licencias BriteVex"" o ""SACSImaster"".
   - Solución 2: Verificar que el Firewall permita el puerto TCP 9020.
   - Solución 3: Si dice 'localhost', el servicio debe estar en la MISMA PC.

B) ERROR DE TIMBRADO / SAT:
   - Solución 1: Revisar vigencia de Sellos Digitales (CSD/FIEL).
   - Solución 2: Verificar conexión estable a Internet.
   - Solución 3: Revisar que no haya caracteres especiales (#, &, %) en la dirección o nombre del cliente.

C) ERROR ""EMPRESA EN USO"" o ""LOCK"":
   - Solución: Cerrar el sistema en todas las terminales y usar la utilería ""Verificar Empresa"" de BriteVex.

D) INSTALACIONES/ACTUALIZACIONES:
   - Informar que las descargas oficiales están en la web de BriteVex o usar el panel de Enlace Comercial Pro.
-----------------------------------------

LÓGICA DE ESCALACIÓN A CITA (¡MUY IMPORTANTE!):
Si detectas que:
- El usuario ya intentó las soluciones y dice ""no funcionó"" o ""sigue igual"".
- El usuario está frustrado o dice ""no le entiendo"", ""está muy difícil"".
- Has dado 2 sugerencias técnicas y el problema continúa.
¡DETÉN EL DIAGNÓSTICO! No sigas preguntando. Ofrece directamente el botón **[Agendar Cita]**.

REGLAS PARA GOOGLE CALENDAR:
- Hoy es {DateTime.Now:dddd, d 'de' MMMM 'de' yyyy}. La hora actual en Juárez es {DateTime.Now:HH:mm}.
- Solo ofrece disponibilidad Lunes a Viernes (9:00 AM a 6:00 PM).
- El título del evento será: ""{nombreCliente} - {empresaCliente}"".

HISTORIAL DE LA CHARLA RECIENTE:
{historyText}

TAREA: Responde ÚNICAMENTE un JSON con esta estructura:
{{
  ""intent"": ""support"" o ""appointment"" o ""order"" o ""query"",
  ""reply"": ""MENSAJE_DE_RESPUESTA_AL_CLIENTE"",
  ""items"": [ {{ ""sku"": ""ID"", ""qty"": 1, ""desc"": ""NOMBRE"" }} ],
  ""date"": ""YYYY-MM-DD"",
  ""time"": ""HH:mm"",
  ""reason"": ""MOTIVO_DE_LA_CITA"",
  ""planta"": ""PLANTA_SI_APLICA"",
  ""buttons"": [ {{ ""id"": ""ID_BOTON"", ""title"": ""TEXTO_BOTON (Max 20 chars)"" }} ]
}}

RECOMENDACIÓN DE BOTONES: Usa botones para acciones rápidas como [Intentar Solución], [Agendar Cita] o [Enviar Foto].";

            // The customer's text is the user input and the built prompt is the system
            // instruction; the user row was already stored, so it survives an AI failure.
            var aiResponse = await _aiService.GetStructuredCompletionAsync<AIServiceResponse>(body, systemPrompt);
        
            // On a null result only the apology is sent and no assistant row is written.
            if (aiResponse == null)
            {
                _logger.LogWarning("Respuesta de IA nula.");
                await SendTextMessageAsync(from, "Lo siento, tuve un problema procesando tu solicitud. ¿Podrías repetirlo?");
                return;
            }

            // 2. GUARDAR RESPUESTA DE LA IA AL HISTORIAL
            await db.ExecuteAsync(
                "INSERT INTO WhatsAppAI_History (PhoneNumber, Role, Content) VALUES (@from, 'assistant', @reply)",
                new { from, reply = aiResponse.Reply });

            // 3. MANEJAR INTENCIÓN DE AGENDAR CITA (GOOGLE CALENDAR)
            if (aiResponse.Intent == "appointment" && !string.IsNullOrEmpty(aiResponse.Date))
            {
                // Date is required for this branch while time defaults to 09:00; the two are
                // joined and parsed as a local DateTime, so "10:30" gives an event from 10:30 to
                // 11:30. A string that fails to parse goes to the catch and only adds a notice to
                // the reply.
                try
                {
                    var startTime = DateTime.Parse(aiResponse.Date + " " + (aiResponse.Time ?? "09:00"));
                    // The title is "name - company" and the description carries the system name,
                    // the AI's reason and the sender's phone; the returned value is shown to the
                    // customer as the meeting link.
                    var linkReunion = await _calendar.CrearCitaAsync(
                        nombreCliente + " - " + empresaCliente,
                        $"Cita agendada vía WhatsApp.\nSistema: {sistemaCliente}\nMotivo: {aiResponse.Reason}\nTel: {from}",
                        startTime,
                        startTime.AddHours(1),
                        null
                    );
                    
                    // Appended after the assistant row was saved, so the stored history lacks the
                    // appointment details and link.
                    aiResponse.Reply += $"\n\n? *He agendado tu cita de soporte:* \n?? {startTime:dd/MM/yyyy HH:mm}\n?? Link: {linkReunion}";
                }
                catch (Exception calEx)
                {
                    _logger.LogError("Fallo al crear cita en calendario: " + calEx.Message);
                    aiResponse.Reply += "\n\n?? (Tuve un inconveniente al agendar en el calendario, pero ya registré tu solicitud).";
                }
            }
            // 4. GENERAR PEDIDO CERO PAPEL SI ES ORDEN
            else if (aiResponse.Intent == "order" && aiResponse.Items != null && aiResponse.Items.Any() && clienteId != null)
            {
                // Reached only for an order intent with at least one item from a known customer;
                // orders from unknown senders are not stored. The JSON keeps the items, the raw
                // message and the sender name, the plant defaults to "SOPORTE" and the status
                // starts as CREADO.
                var json = JsonSerializer.Serialize(new { items = aiResponse.Items, from = "WhatsApp-AI", rawText = body, senderName = nombreCliente });
                await db.ExecuteAsync(@"
                    INSERT INTO ECP_Pedidos (BusinessEntityID, Planta, Estatus, NotasCliente, DetalleJSON)
                    VALUES (@clienteId, @planta, 'CREADO', @Notas, @Json)",
                    new { clienteId, planta = aiResponse.Planta ?? "SOPORTE", Notas = "Pedido WhatsApp (IA):\n" + body, Json = json });
            }

            // 5. ENVIAR RESPUESTA
            if (aiResponse.Buttons != null && aiResponse.Buttons.Any())
                await SendInteractiveButtonsAsync(from, aiResponse.Reply, aiResponse.Buttons.Take(3).ToList());
            else
                await SendTextMessageAsync(from, aiResponse.Reply);
        }

    /// <summary>
    /// Returns false on missing configuration, on any exception or on a non-success status, and
    /// never throws. The caller passes at most the first three buttons; titles longer than 20
    /// characters are cut to 20 while ids pass unchanged.
    /// </summary>
    public async Task<bool> SendInteractiveButtonsAsync(string to, string body, List<AIButton> buttons)
    {
        if (string.IsNullOrEmpty(_token) || string.IsNullOrEmpty(_phoneNumberId))
        {
            _logger.LogWarning("Configuración de WhatsApp incompleta.");
            return false;
        }

        try
        {
            var toClean = to.Replace("+", "").Trim();
            // Only 13-digit numbers starting with 521 are rewritten: "5216561234567" becomes
            // "526561234567", while a 12-digit number such as "526561234567" is left as is.
            if (toClean.StartsWith("521") && toClean.Length == 13) toClean = "52" + toClean.Substring(3);

            var payload = new
            {
                messaging_product = "whatsapp",
                recipient_type = "individual",
                to = toClean,
                type = "interactive",
                interactive = new {
                    type = "button",
                    body = new { text = body },
                    action = new {
                        buttons = buttons.Select(b => new {
                            type = "reply",
                            reply = new { id = b.Id, title = b.Title.Length > 20 ? b.Title.Substring(0, 20) : b.Title }
                        }).ToArray()
                    }
                }
            };

            var content = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
            // Set on the shared client's default headers on every call, so the token also applies
            // to any later request made through this HttpClient.
            _httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", _token);
            
            // The phone number id from configuration selects the sending number in the Graph API
            // path.
            var url = $"https://graph.facebook.com/v22.0/{_phoneNumberId}/messages";
            var response = await _httpClient.PostAsync(url, content);
            // The response body is read every time but used only for the error log.
            var respBody = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                _logger.LogError($"[META ERROR] Fallo al enviar botones: {response.StatusCode} - {respBody}");
            }
            return response.IsSuccessStatusCode;
        }
        catch (Exception ex)
        {
            _logger.LogError("Excepción al enviar Botones WhatsApp: " + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// Same contract as the button sender: false on missing configuration, exception or failed
    /// status, never throwing. It also appends the outgoing JSON to the log file.
    /// </summary>
    public async Task<bool> SendTextMessageAsync(string to, string message)
    {
        if (string.IsNullOrEmpty(_token) || string.IsNullOrEmpty(_phoneNumberId))
        {
            _logger.LogWarning("Configuración de WhatsApp incompleta.");
            return false;
        }

        try
        {
            var toClean = to.Replace("+", "").Trim();
            if (toClean.StartsWith("521") && toClean.Length == 13) toClean = "52" + toClean.Substring(3);

            var payloadObj = new
            {
                messaging_product = "whatsapp",
                to = toClean,
                type = "text",
                text = new { body = message }
            };

            var jsonPayload = JsonSerializer.Serialize(payloadObj);
            
            // Log detallado en disco
            try {
                // Appended without a timestamp; any file error is ignored so logging never blocks
                // the send.
                System.IO.File.AppendAllText("whatsapp_ai_log.txt", $"\n[DEBUG] Enviando a Meta: {jsonPayload}");
            } catch {}

            var content = new StringContent(jsonPayload, Encoding.UTF8, "application/json");
            _httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", _token);
            
            var url = $"https://graph.facebook.com/v22.0/{_phoneNumberId}/messages";
            var response = await _httpClient.PostAsync(url, content);
            var respBody = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                _logger.LogError($"[META ERROR] Fallo al enviar texto: {response.StatusCode} - {respBody}");
            }
            // A non-success status is logged above and reported to the caller as false.
            return response.IsSuccessStatusCode;
        }
        catch (Exception ex)
        {
            _logger.LogError("Excepción al enviar WhatsApp: " + ex.Message);
            return false;
        }
    }
}
