/*
 * Receives WhatsApp webhook payloads, passes each text message through a chain of handlers, and
 * sends text and template messages through Meta's Graph API. HandleIncomingWebHookAsync pulls the
 * sender and body out of every message and hands text to OnIncomingMessageAsync. That method lets
 * the TMS assistant, the driver expense capture and the paused-bot check stop the flow, in that
 * order. Only after those does it resolve the customer by phone and work against the active
 * company's database. Every reply goes through SendTextMessageAsync, which, like
 * SendTemplateMessageAsync, fetches the token on each call, posts JSON, and on success records the
 * outgoing message in the chat service with the id Meta returns.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services;

public class WhatsAppService : IWhatsAppService
{
 private readonly IConfiguration _config;
 private readonly ILogger<WhatsAppService> _logger;
 private readonly HttpClient _httpClient;
 /// <summary>
 /// Read once from configuration in the constructor; when the setting is absent it stays null, and
 /// both send methods then return false before any HTTP call.
 /// </summary>
 private readonly string _phoneNumberId;
 private readonly string _verifyToken;
 /// <summary>
 /// Supplies the connection string on every access, so each SqlConnection targets the company that
 /// is active when the message is processed.
 /// </summary>
 private readonly ICompanyContext _companyContext;
 /// <summary>
 /// The three optional dependencies below each enable one step; when one is null, its step is
 /// skipped and the flow continues.
 /// </summary>
 private readonly EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat.IWhatsAppChatService? _chat;
 private readonly EnlaceComercialPro.Modulos.Tms.Servicios.ITmsChoferGastoService? _choferGasto;
 /// <summary>
 /// Used to resolve IWhatsAppAIService per message rather than injecting it directly.
 /// </summary>
 private readonly IServiceProvider? _sp;

 // Propiedad para obtener el ConnectionString de forma segura
 private string _connectionString => _companyContext.ConnectionString;

 public WhatsAppService(
 IConfiguration config,
 ILogger<WhatsAppService> logger,
 HttpClient httpClient,
 ICompanyContext companyContext,
 EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat.IWhatsAppChatService? chat = null,
 EnlaceComercialPro.Modulos.Tms.Servicios.ITmsChoferGastoService? choferGasto = null,
 IServiceProvider? sp = null)
 {
 _choferGasto = choferGasto;
 _sp = sp;
 _config = config;
 _logger = logger;
 _httpClient = httpClient;
 _phoneNumberId = config["WhatsApp:PhoneNumberId"]!;
 _verifyToken = config["WhatsApp:VerifyToken"] ?? "";
 _companyContext = companyContext;
 _chat = chat;
 }

 // Recorre todas las entradas/cambios del payload del webhook y procesa los mensajes entrantes.
 public async Task HandleIncomingWebHookAsync(JsonElement root)
 {
 // Any exception aborts the rest of the payload, including a KeyNotFoundException from GetProperty
 // when a message lacks "from", "type" or "text"; it is logged and not rethrown.
 try
 {
 if (!root.TryGetProperty("entry", out var entries)) return;
 foreach (var entry in entries.EnumerateArray())
 {
 if (!entry.TryGetProperty("changes", out var changes)) continue;
 foreach (var change in changes.EnumerateArray())
 {
 if (!change.TryGetProperty("value", out var value)) continue;
 if (!value.TryGetProperty("messages", out var msgs)) continue;

 // Messages are handled one after another; each one, including its reply, is fully awaited before
 // the next starts.
 foreach (var msg in msgs.EnumerateArray())
 {
 var from = msg.GetProperty("from").GetString() ?? "";
 var tipo = msg.GetProperty("type").GetString() ?? "";
 if (tipo == "text")
 {
 var body = msg.GetProperty("text").GetProperty("body").GetString() ?? "";
 await OnIncomingMessageAsync(from, body);
 }
 // Notas de voz / imagenes: si el servicio que conoce esos flujos
 // esta disponible, lo delegamos.
 else if ((tipo == "audio" || tipo == "image")
 && _sp?.GetService(typeof(IWhatsAppAIService)) is IWhatsAppAIService aiSvc)
 {
 // Audio and image are handled only when the provider resolves an IWhatsAppAIService; every other
 // type, and media without that service, is ignored.
 await aiSvc.TryProcesarMediaChoferAsync(from, msg, tipo);
 }
 }
 }
 }
 }
 catch (Exception ex)
 {
 _logger.LogError($"Error procesando webhook: {ex.Message}");
 System.IO.File.AppendAllText("whatsapp_log.txt", $"Error procesando webhook de WhatsApp: {ex}\n");
 }
 }

 // -----------------------------------------------------------------------
 // Router: decide que hace WhatsApp con el mensaje entrante de un numero.
 //  1) Asistente de gastos TMS y captura de gastos del chofer
 //  2) Resolver cliente por telefono
 //  3) Planta para un pedido pendiente, o partidas segun el historial
 // -----------------------------------------------------------------------
 private async Task OnIncomingMessageAsync(string from, string body)
 {
 // Only the body length is logged, never its content.
 _logger.LogInformation("WA IN: {len} chars", body?.Length ?? 0);

 // Normalizar el numero recibido.
 var phoneNorm = from.Replace("+", "").Trim();
 if (phoneNorm.StartsWith("+"))
 phoneNorm = "+" + phoneNorm.Substring(3);

 // One connection serves every query below; Dapper opens a closed connection for each call and
 // closes it again afterwards.
 using var conn = new SqlConnection(_connectionString);

 // 1) Asistente de gastos TMS.
 try
 {
 // The `as` cast to the concrete WhatsAppAIService skips this step when a different implementation
 // is registered; a true result ends handling with no reply sent from here.
 var ai = _sp?.GetService(typeof(IWhatsAppAIService)) as WhatsAppAIService;
 if (ai != null && await ai.TryAsistenciaAsync(from, body)) return;
 }
 catch (Exception ex)
 {
 // A failure is only logged, and the message falls through to the expense capture step.
 _logger.LogWarning($"TryAsistenciaChoferAsync error: {ex.Message}");
 }

 // 1.5) Captura de gastos del chofer: si la reclama, responde y termina.
 if (_choferGasto != null)
 {
 try
 {
 // Receives the normalized phone, while the other handlers get the raw sender.
 var (claimed, reply) = await _choferGasto.TryCapturarGastoAsync(phoneNorm, body, null);
 if (claimed)
 {
 // A claimed message with an empty reply ends silently.
 if (!string.IsNullOrEmpty(reply)) await SendTextMessageAsync(from, reply);
 return;
 }
 }
 catch (Exception ex)
 {
 _logger.LogWarning($"TmsChoferGastoService.TryCapturarGastoAsync error: {ex.Message}");
 }
 }

 // 1.6) ChatBot pausado: numero atendido por un humano
 if (_chat != null)
 {
 try
 {
 // Only HasValue is checked, so any stored date stops the bot whether or not it is in the past; if
 // the lookup throws, the empty catch lets the bot continue.
 var pausadoHasta = await _chat.BotPausadoHastaAsync(from);
 if (pausadoHasta.HasValue) return; // humano
 }
 catch { }
 }

 // 2) Cliente
 var (cli, ambiguo) = await WhatsAppClienteResolver.ResolverAsync(conn, phoneNorm);
 // An unknown number gets a fixed notice and nothing is written to the database.
 if (cli == null)
 {
 await SendTextMessageAsync(from, "🙏 Soy el Bot de Enlace Comercial. Este numero no esta registrado o aprobado para informacion automatica. Un asesor te contactara pronto.");
 return;
 }

 var clienteId = cli.BusinessEntityID;
 var clienteNombre = cli.NombreCompleto;

 // The descriptions of all active products with IdiomaId 2 act as plant keywords in both the
 // pending-order step and the destination step.
 var productosKeywords = await conn.QueryAsync<string>(
 @"SELECT pd.Descripcion FROM CAT_Productos p
 INNER JOIN CAT_Descripciones pd ON p.ProductoId = pd.ProductoId AND pd.IdiomaId=2
 WHERE p.IsActive=1", new { clienteId });

 // Both sides are uppercased before Contains, which makes keyword matching case-insensitive.
 var bodyUpper = body.ToUpper();

 // 3) Pedido pendiente: si el mensaje menciona una planta, se asigna y se confirma.
 var prodRelevante = await conn.QueryFirstOrDefaultAsync<int?>(
 "SELECT TOP 1 oc.Producto FROM OC_OrdenVenta oc WHERE oc.Cliente=@clienteId ORDER BY oc.Fecha DESC",
 new { clienteId });

 // Needs the customer to have at least one order and at least one keyword; the first keyword found
 // in the message, in query row order, wins.
 if (prodRelevante.HasValue && productosKeywords.Any())
 {
 foreach (var keyword in productosKeywords)
 {
 if (bodyUpper.Contains(keyword.ToUpper()))
 {
 await conn.ExecuteAsync(
 "INSERT INTO INV_EquipoMontaje (ClienteID, ProductoID, Serie, TipoVenta) VALUES (@Id, 1, @nombrePlanta, 'CRM-AI')",
 new { nombrePlanta = keyword, Id = prodRelevante });
 await SendTextMessageAsync(from,
 $"Hola {clienteNombre}!\n✅ Registramos tu pedido para la planta {keyword}. Gracias!");
 // Returning here keeps the line matching below from running for the same message.
 return;
 }
 }
 }

 // Planta destino: unica, por confirmar, o la mencionada en el mensaje.
 var plantaDestino = "Desconocido";
 // With keywords {A} the destination is A; with {A,B} it is B when the message mentions B and "Por
 // confirmar" otherwise; with none it stays "Desconocido". A mentioned keyword only reaches this
 // step when the customer has no orders, because the earlier step returns first.
 if (productosKeywords.Any())
 {
 if (productosKeywords.Count() > 1)
 plantaDestino = "Por confirmar";
 else
 plantaDestino = productosKeywords.FirstOrDefault() ?? "Desconocido";

 foreach (var keyword in productosKeywords)
 {
 if (bodyUpper.Contains(keyword.ToUpper()))
 {
 plantaDestino = keyword;
 break;
 }
 }
 }

 var bodyLines = body.Split(new[] { '\n', '\n' }, StringSplitOptions.RemoveEmptyEntries);
 var historial = await conn.QueryAsync<object>(@"
SELECT TOP 15 p.TEM_Codigo as TEM, ISNULL(p.TEM_Serie,'') as Serie, cd.Descripcion as [Desc], MAX(mc.FechaEvento) as Ultima
FROM TAB_EquipoMontaje p
INNER JOIN INV_MovimientosCab mc ON mc.MovimientoId = p.TEM_MovimientoEntradaID
INNER JOIN OC_OrdenVenta oc ON oc.MovimientoID = mc.MovimientoId
INNER JOIN CAT_Productos pr ON pr.ProductoId = oc.Producto
INNER JOIN CAT_Descripciones cd ON pr.ProductoId = cd.ProductoId AND cd.IdiomaId=2
WHERE oc.Cliente=@clienteId
GROUP BY p.TEM_Codigo, p.TEM_Serie, cd.Descripcion
ORDER BY MAX(mc.FechaEvento) DESC", new { clienteId });

 // Both lists grow together, one entry per matched line: structured items for the stored JSON and
 // display lines for the reply.
 var productsToNotify = new List<object>();
 var docLines = new List<string>();
 foreach (var line in bodyLines)
 {
 var miTrim = line.Trim();
 if (string.IsNullOrWhiteSpace(miTrim)) continue;

 // Example: "3 bombas" gives cantidad 3 and cleanLine "BOMBAS". Only the first run of digits
 // counts, and a run too large for int makes TryParse set cantidad to 0.
 var cantidad = 1;
 var numMatch = Regex.Match(miTrim, @"\d+");
 if (numMatch.Success) int.TryParse(numMatch.Value, out cantidad);

 string? codigo = null;
 string descMatch = "";

 // Quitar los numeros y tokenizar la descripcion
 var cleanLine = Regex.Replace(miTrim.ToUpper(), @"\d+", "").Trim();
 // Lines that are mostly digits drop out here, so they never reach the serial lookup below.
 if (cleanLine.Length < 3) continue;

 // Buscar en historial
 foreach (var item in historial)
 {
 dynamic d = item;
 string desc = ((string)d.Desc).ToUpper();
 // A history row matches when its description contains the whole cleaned text or any word longer
 // than four characters. The first match in history order, most recent first, is taken.
 if (desc.Contains(cleanLine) ||
 cleanLine.Split(' ').Any(w => w.Length > 4 && desc.Contains(w)))
 {
 codigo = (string)d.TEM.ToString();
 descMatch = (string)d.Desc;
 break;
 }
 }

 // Falls back to an exact serial match on the trimmed line, which keeps its digits and original
 // case.
 if (codigo == null)
 {
 dynamic? prod = await conn.QueryFirstOrDefaultAsync<object>(@"
SELECT TOP 1 mc.TEM_Codigo FROM TAB_EquipoMontaje mc
INNER JOIN OC_OrdenVenta oc ON oc.MovimientoID = mc.MovimientoId
WHERE oc.Cliente=@clienteId AND mc.TEM_Serie=@Body", new { Body = miTrim, clienteId });

 if (prod != null && prod.TEM_Codigo != null)
 {
 codigo = (string)prod.TEM_Codigo.ToString();
 descMatch = $"Producto {codigo}";
 }
 }

 // Lines that match nothing are dropped without any notice to the sender.
 if (codigo == null) continue;

 productsToNotify.Add(new { sku = codigo, qty = cantidad, desc = descMatch });
 docLines.Add($"• {cantidad} x {descMatch}");

 // Registrar interes en el equipo de montaje
 try
 {
 // int.Parse throws for a non-numeric code; the empty catch ignores that, and the line still
 // counts in the reply.
 await conn.ExecuteAsync(
 "UPDATE TAB_EquipoMontaje SET TipoVenta='CRM-REGISTERED' WHERE TEM_Codigo=@p",
 new { c = clienteId, f = miTrim, p = int.Parse(codigo) });
 }
 catch { }
 }

 // The stored request keeps the matched items, the raw text and the destination plant as JSON, and
 // writes the destination into the Producto column.
 if (productsToNotify.Any())
 {
 var result = System.Text.Json.JsonSerializer.Serialize(new { items = productsToNotify, via = "WHATSAPP", original_text = body, cliente_nombre = clienteNombre });
 await conn.ExecuteAsync(
 "INSERT INTO OC_SolicitudesEquipo(ClienteID,Producto,Mensaje,Resultado) VALUES(@clienteId,@planta,@Notas,@Json)",
 new { clienteId, planta = plantaDestino, Notas = $"WhatsApp: {body}", Json = result });

 var notifyMsg = string.Join("\n", docLines);
 // "Por confirmar" only arises when there are several keywords and the message names none of them;
 // the reply then lists every keyword.
 if (plantaDestino == "Por confirmar")
 {
 var detected = string.Join(", ", productosKeywords);
 await SendTextMessageAsync(from,
 $"Hola {clienteNombre}!\n✅ Tengo {productsToNotify.Count} productos en historial:\n{notifyMsg}\n❓ No encontre '{detected}'. Quieres que te contacte un asesor?");
 }
 else
 {
 await SendTextMessageAsync(from,
 $"Hola {clienteNombre}!\n✅ Registre {productsToNotify.Count} productos en historial:\n{notifyMsg}\n📍 Planta: {plantaDestino}.");
 }
 }
 else
 {
 // With no matched lines, the whole body is echoed back and nothing is stored.
 await SendTextMessageAsync(from,
 $"Hola {clienteNombre}!\n✅ {body} registrado. Un asesor te contactara pronto.");
 }
 }

 // -----------------------------------------------------------------------
 // Envio de mensajes
 // -----------------------------------------------------------------------
 public async Task<bool> SendTextMessageAsync(string to, string message)
 {
 // Lee el valor de Meta de la empresa activa.
 var accessToken = await Configuracion.MetodosGenerales.GobiernoConfig.ObtenerMetaTokenAsync(
 new Microsoft.AspNetCore.Http.HttpContextAccessor().HttpContext,
 _config,
 _companyContext);

 // The token comes from the current HttpContext when a request is in progress, and is null outside
 // one. Missing settings return false without throwing.
 if (string.IsNullOrEmpty(_phoneNumberId) || string.IsNullOrEmpty(accessToken))
 {
 _logger.LogWarning("WhatsApp: WhatsApp:PhoneNumberId o WhatsApp:AccessToken no configurados. Mensaje no enviado.");
 return false;
 }

 try
 {
 // Removing "+" leaves the recipient as digits only.
 var telefono = to.Replace("+", "").Trim();
 if (telefono.StartsWith("+") && telefono.Length == 12)
 telefono = "+" + telefono.Substring(3);

 var payload = new
 {
 messaging_product = "whatsapp",
 to = telefono,
 type = "text",
 text = new { body = message }
 };

 var jsonContent = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
 _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
 var url = $"https://graph.facebook.com/v17.0/{_phoneNumberId}/messages";

 var response = await _httpClient.PostAsync(url, jsonContent);

 // Only a 2xx status counts as sent; its body is then parsed for the message id.
 if (response.IsSuccessStatusCode)
 {
 _logger.LogInformation($"WA OUT a {to}");
 System.IO.File.AppendAllText("whatsapp_log.txt", $"WA OUT a {to}: {message?.Length ?? 0} chars\n");
 if (_chat != null)
 {
 try
 {
 var respBody = await response.Content.ReadAsStringAsync();
 // The chat record uses the normalized number rather than `to`; a failure to record is swallowed
 // and the send still returns true.
 await _chat.RegistrarSalienteAsync(telefono, "text", message, ParseMetaMessageId(respBody));
 }
 catch { }
 }
 return true;
 }

 // A non-success response logs Meta's error body; network failures and timeouts land in the catch
 // below, and both paths return false.
 var errorBody = await response.Content.ReadAsStringAsync();
 _logger.LogError($"Error Meta API: {errorBody}");
 System.IO.File.AppendAllText("whatsapp_log.txt", $"Error Meta API a {to}\n{errorBody}\n");
 return false;
 }
 catch (Exception ex)
 {
 _logger.LogError($"Exception al enviar WhatsApp: {ex.Message}");
 return false;
 }
 }

 // -----------------------------------------------------------------------
 // Chatter: extrae el primer messages[].id de la respuesta cruda de Meta.
 // -----------------------------------------------------------------------
 private static string? ParseMetaMessageId(string respBody)
 {
 try
 {
 // Yields null for a blank body, malformed JSON, or a missing or empty messages array;
 // {"messages":[{"id":"x"}]} yields "x".
 if (string.IsNullOrWhiteSpace(respBody)) return null;
 using var j = JsonDocument.Parse(respBody);
 if (j.RootElement.TryGetProperty("messages", out var msgs) &&
 msgs.ValueKind == JsonValueKind.Array &&
 msgs.GetArrayLength() > 0)
 {
 if (msgs[0].TryGetProperty("id", out var idEl))
 return idEl.GetString();
 }
 }
 catch { }
 return null;
 }

 // -----------------------------------------------------------------------
 // Envio de plantillas aprobadas (coaching). Idioma por defecto es-MX.
 // bodyParams: valores en orden de {{1}},{{2}}... del cuerpo de la plantilla.
 // -----------------------------------------------------------------------
 public async Task<bool> SendTemplateMessageAsync(string to, string templateName, string languageCode = "es_MX", string[]? bodyParams = null)
 {
 var accessToken = await Configuracion.MetodosGenerales.GobiernoConfig.ObtenerMetaTokenAsync(
 new Microsoft.AspNetCore.Http.HttpContextAccessor().HttpContext,
 _config,
 _companyContext);

 if (string.IsNullOrEmpty(_phoneNumberId) || string.IsNullOrEmpty(accessToken))
 {
 _logger.LogWarning("WhatsApp: WhatsApp:PhoneNumberId o WhatsApp:AccessToken no configurados. Plantilla no enviada.");
 return false;
 }

 // The name is checked only after the credentials, so a missing token is reported first.
 if (string.IsNullOrWhiteSpace(templateName))
 {
 _logger.LogWarning("WhatsApp: nombre de plantilla vacio. No se envio.");
 return false;
 }

 try
 {
 var telefono = to.Replace("+", "").Trim();
 if (telefono.StartsWith("+") && telefono.Length == 12)
 telefono = "+" + telefono.Substring(3);

 object plantilla;
 // The parameters fill the body placeholders in array order, so two values fill {{1}} and {{2}};
 // null entries are sent as empty strings.
 if (bodyParams != null && bodyParams.Length > 0)
 {
 plantilla = new
 {
 name = templateName,
 language = new { code = languageCode },
 components = new[]
 {
 new
 {
 type = "body",
 parameters = bodyParams.Select(p => new { type = "text", text = p ?? "" }).ToArray()
 }
 }
 };
 }
 else
 {
 // Without parameters, the payload has no components key at all.
 plantilla = new
 {
 name = templateName,
 language = new { code = languageCode }
 };
 }

 var payload = new
 {
 messaging_product = "whatsapp",
 to = telefono,
 type = "template",
 template = plantilla
 };

 var jsonContent = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
 _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
 var url = $"https://graph.facebook.com/v17.0/{_phoneNumberId}/messages";

 var response = await _httpClient.PostAsync(url, jsonContent);

 if (response.IsSuccessStatusCode)
 {
 _logger.LogInformation($"WA OUT (template {templateName}) a {to}");
 System.IO.File.AppendAllText("whatsapp_log.txt", $"WA OUT (template {templateName}) a {to}\n");
 if (_chat != null)
 {
 try
 {
 // The chat service stores a readable summary rather than the rendered template, with the
 // parameters joined by " | ".
 var texto = $"Plantilla enviada automaticamente: {templateName}.{(bodyParams != null && bodyParams.Length > 0 ? " Parametros: " + string.Join(" | ", bodyParams) : "")}";
 var respBody = await response.Content.ReadAsStringAsync();
 await _chat.RegistrarSalienteAsync(telefono, "template", texto, ParseMetaMessageId(respBody));
 }
 catch { }
 }
 return true;
 }

 var errorBody = await response.Content.ReadAsStringAsync();
 _logger.LogError($"Error Meta API (template {templateName}): {errorBody}");
 System.IO.File.AppendAllText("whatsapp_log.txt", $"Error Meta API (template {templateName}) a {to}\n{errorBody}\n");
 return false;
 }
 catch (Exception ex)
 {
 _logger.LogError($"Exception al enviar plantilla WhatsApp: {ex.Message}");
 return false;
 }
 }
}
