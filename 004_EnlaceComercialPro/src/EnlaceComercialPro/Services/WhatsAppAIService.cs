/*
 * Receives the webhook payloads that Meta's WhatsApp API posts, and answers each customer or
 * driver message through the same API. Each message is checked against a recent-id cache, then
 * routed by type. Text and button replies go through the portal assistant, driver expense capture,
 * and then an AI model that can book a Google Calendar appointment or save an order. Photos and
 * documents are first offered to the driver attachment flow, and unclaimed photos are read as
 * order lists by a vision model. Every send goes through one HTTP helper and is logged through the
 * optional chat service. Process-wide static dictionaries dedupe messages and cap how often each
 * phone is served.
 */
using System.Collections.Concurrent;
using System.Globalization;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using static Configuracion.MetodosGenerales.GobiernoConfig;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// One order line as the AI returns it, and also the filtered, trimmed form that
    /// ProcesarTextoAsync serializes into the PedidosWhatsApp Json column.
    /// </summary>
    public class AIOrderItem
{
    public string Sku { get; set; } = string.Empty;
    public int Qty { get; set; }
    public string Desc { get; set; } = string.Empty;
}

// ════════════════════════════════════════════════════════════════════════════
// WhatsAppAIService.cs — orquestador del flujo de mensajes de WhatsApp.
// Mantiene la conexión con la API de Meta, la identificación del cliente,
// los pedidos por foto/texto y el motor de IA para pedidos en lenguaje natural.
// ════════════════════════════════════════════════════════════════════════════
public class WhatsAppAIService : IWhatsAppAIService
{
    private readonly IConfiguration _configuration;
    private readonly ILogger<WhatsAppAIService> _logger;
    private readonly HttpClient _httpClient;
    private readonly IAIService _aiService;
    private readonly IGoogleCalendarService _calendar;
    /// <summary>
    /// Read once from configuration and may be null; every send method checks it before building a
    /// request, and both media downloads send it as the bearer token.
    /// </summary>
    private readonly string? _metaAccessToken;
    private readonly string _metaPhoneNumberId;
    private readonly ICompanyContext _companyContext;
    private readonly IWhatsAppLeadCaptureService _leadCapture;
    private readonly ITmsChoferGastoService _choferGasto;
    private readonly ITmsAdjuntoService _adjunto;
    private readonly IWhatsAppChatService? _chat;
    private readonly IAsistenciaWhatsApp? _asistencia;

    /// <summary>
    /// Evaluated on every access, so each new SqlConnection uses whatever database the current
    /// company context points to at that moment.
    /// </summary>
    private string _connectionString => _companyContext.ConnectionString;

    public WhatsAppAIService(
        IConfiguration config,
        ILogger<WhatsAppAIService> logger,
        HttpClient httpClient,
        IAIService aiService,
        IGoogleCalendarService calendar,
        ICompanyContext companyContext,
        IWhatsAppLeadCaptureService leadCapture,
        ITmsChoferGastoService choferGasto,
        ITmsAdjuntoService adjunto,
        IWhatsAppChatService? chat = null,
        IAsistenciaWhatsApp? asistencia = null)
    {
        _chat = chat;
        _asistencia = asistencia;
        _configuration = config;
        _logger = logger;
        _httpClient = httpClient;
        _aiService = aiService;
        _calendar = calendar;
        _metaAccessToken = _configuration["WhatsApp:AccessToken"];
        _metaPhoneNumberId = _configuration["WhatsApp:PhoneNumberId"] ?? "";
        _companyContext = companyContext;
        _leadCapture = leadCapture;
        _choferGasto = choferGasto;
        _adjunto = adjunto;
    }

    // ── Anti replay ──
    // Evita procesar el mismo wamid si Meta reintenta el webhook (red lenta).
    private static readonly ConcurrentDictionary<string, DateTime> _waProcessed = new();

    /// <summary>
    /// Registra el wamid. Devuelve false si ya se había procesado (duplicado).
    /// </summary>
    private static bool MensajeEsNuevo(string? wamid)
    {
        // The sweep only starts once the cache holds more than 2000 ids, and then removes only
        // entries older than 60 minutes; if all entries are recent, nothing is removed and the
        // cache keeps growing.
        var ahora = DateTime.UtcNow;
        if (_waProcessed.Count > 2000)
        {
            foreach (var k in _waProcessed)
                if ((ahora - k.Value).TotalMinutes > 60)
                    _waProcessed.TryRemove(k.Key, out _);
        }
        // TryAdd is both the check and the record: it returns false when the id is already
        // present, so a webhook retry carrying the same id is seen as a duplicate.
        return _waProcessed.TryAdd(wamid ?? "", ahora);
    }

    // ── Texto contextual de un mensaje ──
    // No todos los mensajes traen "text": un botón de plantilla o una respuesta
    // de botón o de lista tienen su texto útil en otro lado.
    private static string TextoEntranteMensaje(JsonElement message, string type)
    {
        // Sources are tried in a fixed order: template button text, then the interactive button
        // reply title, then the list reply title. The first one present wins, and any JSON access
        // error gives an empty string.
        try
        {
            // Tocó un botón de plantilla → el texto del botón
            if (type == "button" && message.TryGetProperty("button", out var bp) &&
                bp.TryGetProperty("text", out var bt))
                return bt.GetString() ?? "";

            // Messages with no interactive object, such as a button type with no text, end here
            // with an empty string, which the webhook loop then skips.
            if (!message.TryGetProperty("interactive", out var it)) return "";

            // Tocó un botón interactivo o eligió una opción de lista
            if (it.TryGetProperty("button_reply", out var br) &&
                br.TryGetProperty("title", out var brt))
                return brt.GetString() ?? "";
            if (it.TryGetProperty("list_reply", out var lr) &&
                lr.TryGetProperty("title", out var lrt))
                return lrt.GetString() ?? "";
        }
        catch { }
        return "";
    }

    // ── Pausa del bot ──
    // Si un agente tomó la conversación, el bot no contesta.
    private async Task<bool> BotPausadoAsync(string from)
    {
        // Without the optional chat service the bot never counts as paused, and a failing lookup
        // also returns false, so an error makes the bot answer instead of staying silent.
        if (_chat == null) return false;
        try
        {
            return (await _chat.BotPausadoHastaAsync(from)).HasValue;
        }
        catch
        {
            return false;
        }
    }

    // ── Webhook de Meta ──────────────────────────────────────────────────
    public async Task HandleIncomingWebHookAsync(JsonElement root)
    {
        try
        {
            // The payload is walked as entry, then changes, then value.messages; any level that is
            // missing is skipped, so status-only callbacks with no messages array produce no work.
            if (!root.TryGetProperty("entry", out var entries)) return;

            foreach (var entry in entries.EnumerateArray())
            {
                if (!entry.TryGetProperty("changes", out var changes)) continue;

                foreach (var change in changes.EnumerateArray())
                {
                    if (!change.TryGetProperty("value", out var value) ||
                        !value.TryGetProperty("messages", out var messages))
                        continue;

                    foreach (var message in messages.EnumerateArray())
                    {
                        // GetProperty throws when from or type is missing; the exception goes to
                        // the outer catch, which ends processing of every later message in the
                        // same payload.
                        var from = message.GetProperty("from").GetString() ?? "";
                        var type = message.GetProperty("type").GetString() ?? "";
                        var wamid = message.TryGetProperty("id", out var idEl) ? idEl.GetString() ?? "" : "";

                        // Messages with no id are never deduplicated; only a non-empty id that is
                        // already cached is dropped.
                        if (!string.IsNullOrEmpty(wamid) && !MensajeEsNuevo(wamid))
                        {
                            _logger.LogInformation("[WhatsApp] wamid duplicado descartado");
                            continue;
                        }

                        if (type == "text")
                        {
                            var body = message.GetProperty("text").GetProperty("body").GetString() ?? "";
                            await ProcesarTextoAsync(from, body);
                        }
                        else if (type == "interactive" || type == "button")
                        {
                            // Button and list replies are handed to the text engine as a bracketed
                            // marker with at most 100 characters of the chosen title, so the AI
                            // and the stored history can tell a tap from typed text.
                            var texto = TextoEntranteMensaje(message, type);
                            if (texto.Length == 0) continue;

                            _logger.LogInformation("[WhatsApp] respuesta de botón o lista recibida");
                            await ProcesarTextoAsync(from, "[Botón: " + Recortar(texto, 100) + "]");
                        }
                        else if (type == "image" || type == "document")
                        {
                            await ProcesarMediaAsync(from, message, type);
                        }
                        else if (type == "video" || type == "sticker" || type == "audio" ||
                                 type == "location" || type == "contacts")
                        {
                            // The fixed notice is sent only when the bot is not paused and the
                            // phone still has hourly quota, and checking the quota uses up one of
                            // the five hourly slots.
                            if (await BotPausadoAsync(from) || !PedidoEspecialPermitido(from)) continue;

                            var aviso = type == "audio"
                                ? "🎤 Por ahora no puedo escuchar audios. ¿Me lo escribes, por favor?"
                                : "Por ahora solo puedo leer texto y fotos. ¿Me lo escribes, por favor?";
                            await SendTextMessageAsync(from, aviso);
                        }
                    }
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogError("[HandleIncomingWebHookAsync] " + ex.Message);
            // Appends the full exception, with a local timestamp, to a file relative to the
            // process working directory, in addition to logging the message.
            File.AppendAllText("whatsapp_errors.log", $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {ex}\n");
        }
    }

    // ── Foto o documento entrante ────────────────────────────────────────
    // Primero se ofrece al flujo del chofer; si no lo atiende y es una foto,
    // se intenta leer como pedido.
    private async Task ProcesarMediaAsync(string from, JsonElement message, string type)
    {
        try
        {
            // The media object sits under a property named like the message type, for example
            // message.image or message.document.
            if (!message.TryGetProperty(type, out var media)) return;

            var mediaId = media.TryGetProperty("id", out var mid)         ? mid.GetString() ?? "" : "";
            var mime    = media.TryGetProperty("mime_type", out var mt)   ? mt.GetString() ?? "" : "";
            var caption = media.TryGetProperty("caption", out var cp)     ? cp.GetString() ?? "" : "";
            // When Meta sends no file name, a default based on the type is used, because the
            // driver attachment flow is always given a name.
            var nombre  = media.TryGetProperty("filename", out var fn)
                ? fn.GetString() ?? ""
                : (type == "image" ? "foto.jpg" : "documento.pdf");

            if (string.IsNullOrEmpty(mediaId)) return;

            var phoneClean = from.Replace("+", "").Trim();
            // Turns the 521 mobile prefix into 52, so the number matches how driver and customer
            // phones are looked up; unlike TelefonoEnvio, this does not check the length.
            if (phoneClean.StartsWith("521")) phoneClean = "52" + phoneClean.Substring(3);

            var (bytes, mimeReal) = await DescargarMediaWhatsAppAsync(mediaId);
            if (bytes == null || bytes.Length == 0) return;
            // The mime type from the webhook is preferred; the one from the media metadata is used
            // only when the webhook left it empty.
            if (string.IsNullOrEmpty(mime)) mime = mimeReal;

            try
            {
                // The driver flow gets the first chance at every image and document. When it
                // claims the file, its reply, if any, is sent and nothing else runs.
                var (procesado, respuesta) = await _adjunto.ProcesarParaChoferAsync(phoneClean, bytes, mime, nombre, caption);
                if (procesado)
                {
                    if (!string.IsNullOrEmpty(respuesta))
                        await SendTextMessageAsync(from, respuesta);
                    return;
                }
            }
            catch (Exception exCh)
            {
                // A failing driver flow is only logged, and the image still falls through to the
                // order reading below.
                _logger.LogWarning("[WhatsApp media] flujo de chofer falló: " + exCh.Message);
            }

            // Documents not claimed by the driver flow end here with no reply, and images are read
            // as orders only while no agent has paused the bot.
            if (type == "image" && !await BotPausadoAsync(from))
                await ProcesarFotoPedidoAsync(from, phoneClean, bytes, mime, caption);
        }
        catch (Exception ex)
        {
            _logger.LogError("[WhatsApp media] error: " + ex.Message);
        }
    }

    // ── Foto de chofer ───────────────────────────────────────────────────
    // Un chofer manda factura, ticket o comprobante y el sistema lo procesa.
    public async Task<bool> TryProcesarMediaChoferAsync(string from, JsonElement message, string type)
    {
        // Public variant of the driver half of ProcesarMediaAsync that reports whether the driver
        // flow claimed the file. Every failure, including a missing id or an empty download,
        // returns false so the caller can try other handling.
        try {
        if (!message.TryGetProperty(type, out var media)) return false;

        var mediaId = media.TryGetProperty("id", out var mid)   ? mid.GetString() ?? "" : "";
        if (string.IsNullOrEmpty(mediaId)) return false;

        var mime    = media.TryGetProperty("mime_type", out var mt) ? mt.GetString() ?? "" : "";
        var caption = media.TryGetProperty("caption", out var cp)   ? cp.GetString() ?? "" : "";
        var nombre  = media.TryGetProperty("filename", out var fn)
            ? fn.GetString() ?? ""
            : (type == "image" ? "foto.jpg" : "documento.pdf");

        var phoneClean = from.Replace("+", "").Trim();
        if (phoneClean.StartsWith("521")) phoneClean = "52" + phoneClean.Substring(3); // 521 + 10 dígitos → 52 + 10 dígitos

        var (bytes, mimeReal) = await DescargarMediaWhatsAppAsync(mediaId);
        if (bytes == null || bytes.Length == 0) return false;
        if (string.IsNullOrEmpty(mime)) mime = mimeReal;

        var (procesado, respuesta) = await _adjunto.ProcesarParaChoferAsync(phoneClean, bytes, mime, nombre, caption);
        if (procesado && !string.IsNullOrEmpty(respuesta))
            await SendTextMessageAsync(from, respuesta);

        return procesado;
        }
        catch (Exception ex)
        {
            _logger.LogWarning($"[TryProcesarMediaChoferAsync] Error: {ex.Message}");
            return false;
        }
    }

    // ── Pedido por foto ────────────────────────────────────────────────────
    // Un cliente manda la foto de su lista de productos; Vision la lee y el
    // pedido queda registrado.
    private async Task ProcesarFotoPedidoAsync(
        string from, string phoneClean, byte[] bytes, string mime, string caption)
    {
        // Checks run in this order: size, mime, hourly quota, whether the customer is known,
        // vision reading, parsing, and then storing. Each early exit either replies or hands off
        // to the text flow.
        if (bytes == null || bytes.Length == 0) return;

        // The limit is 900 × 1024 = 921,600 bytes; a 1 MB photo (1,048,576 bytes) gets the "too
        // heavy" reply and is never sent to the vision model.
        if (bytes.Length > 900 * 1024)
        {
            await SendTextMessageAsync(from, "📸 Recibí tu foto, pero es muy pesada. Mándala desde tu celular en mejor calidad, por favor.");
            return;
        }

        // Any missing or non-image mime type is replaced with image/jpeg, so the vision call
        // always receives an image type.
        if (string.IsNullOrWhiteSpace(mime) || !mime.StartsWith("image/"))
            mime = "image/jpeg";

        // When the phone has no quota left the photo is dropped silently. When it falls back to
        // ProcesarTextoAsync, that method takes a second slot from the same five-per-hour window.
        if (!PedidoEspecialPermitido(from))
        {
            _logger.LogWarning("[WhatsApp foto] límite de mensajes por hora alcanzado");
            return;
        }

        // Un número sin cliente identificado pasa al flujo de texto con la leyenda de la foto.
        await using (var cn = new SqlConnection(_connectionString))
        {
            // This check uses the raw sender number, while the order lookup further down uses the
            // normalized phoneClean. An unknown sender gets the text flow with the caption in
            // place of the vision call.
            if ((await WhatsAppClienteResolver.ResolverAsync(cn, from)).Cliente == null)
            {
                await ProcesarTextoAsync(from, "[Foto recibida: " + caption + "]");
                return;
            }
        }

        string? lectura = null;
        try
        {
            lectura = await _aiService.GetVisionCompletionAsync(
                "Lee la foto de este pedido y devuelve cada producto en una línea con código, descripción, cantidad y unidad.",
                bytes, mime);
        }
        catch (Exception exLr)
        {
            _logger.LogWarning($"[WhatsApp foto] lectura de la foto falló: {exLr.Message}");
        }

        // An empty result, or a result starting with "error" in any letter case, is treated as no
        // reading, and the caption goes to the text flow instead.
        if (string.IsNullOrWhiteSpace(lectura) || lectura.StartsWith("error", StringComparison.OrdinalIgnoreCase))
        {
            _logger.LogInformation("[WhatsApp foto] sin lectura de Vision, pasa al flujo de texto");
            await ProcesarTextoAsync(from, "[Foto recibida: " + caption + "]");
            return;
        }

        // From here on the items come from VisionPedidoExtractor. An empty list gets a request to
        // type the order, and nothing is stored.
        var partidas = VisionPedidoExtractor.Parse(lectura);
        if (partidas.Count == 0)
        {
            await SendTextMessageAsync(from, "📸 Recibí tu foto, pero no pude leer productos en ella. ¿Me escribes tu pedido, por favor?");
            return;
        }

        using var cnPedido = new SqlConnection(_connectionString);

        int? clienteId = null;
        string nombreCliente = "Cliente";
        try
        {
            // The client is resolved a second time using phoneClean. A throw here leaves clienteId
            // null, and the photo then goes down the lead branch below even though the earlier
            // check found a client.
            var cliente = (await WhatsAppClienteResolver.ResolverAsync(cnPedido, phoneClean)).Cliente;
            clienteId = cliente?.BusinessEntityID;
            nombreCliente = cliente?.NombreCompleto ?? "Cliente";
        }
        catch (Exception exCli)
        {
            _logger.LogWarning("[WhatsApp foto] no se pudo identificar al cliente: " + exCli.Message);
        }

        var resumen = new StringBuilder();
        // The reply lists at most 15 items, while the stored JSON keeps them all. With 18 items,
        // for example, the reply shows 15 lines followed by "… y 3 más".
        foreach (var p in partidas.Take(15))
        {
            var unidad = string.IsNullOrWhiteSpace(p.Unidad) ? "" : p.Unidad + " ";
            // The 0.## format drops trailing zeros, so 2.50 prints as 2.5 and 3 prints as 3; when
            // there is no unit, the extra space is left out.
            resumen.AppendLine($"• {p.Cantidad:0.##} {unidad}{p.Nombre}".Trim());
        }
        if (partidas.Count > 15)
            resumen.AppendLine($"… y {partidas.Count - 15} más");

        if (clienteId.HasValue)
        {
            // The stored JSON records the channel as whatsapp_foto and puts a placeholder in
            // original_text when the photo came with no caption.
            var json = JsonSerializer.Serialize(new
            {
                items = partidas.Select(p => new { Codigo = p.Codigo, Descripcion = p.Nombre, Cantidad = p.Cantidad, Unidad = p.Unidad }),
                via = "whatsapp_foto",
                original_text = string.IsNullOrWhiteSpace(caption) ? "(foto sin texto)" : caption,
                cliente_nombre = nombreCliente
            });

            try
            {
                // Unlike the text order insert, this one does not read back the new id, so the
                // confirmation sent to the customer has no order number.
                await cnPedido.ExecuteAsync(
                    @"INSERT INTO dbo.PedidosWhatsApp (BusinessEntityID, Planta, Notas, Json, Fecha)
                      VALUES (@clienteId, @planta, @Notas, @Json, GETDATE())",
                    new { clienteId, planta = "Principal", Notas = $"Pedido por foto de WhatsApp ({partidas.Count} partidas)", Json = json });

                await SendTextMessageAsync(from,
                    $"✅ Recibí tu pedido por foto:\n\n{resumen}\nYa quedó registrado; en breve te lo confirmamos.");
            }
            catch (Exception exPed)
            {
                _logger.LogError("[WhatsApp foto] error al registrar el pedido: " + exPed.Message);
                // A failed insert is logged, and the customer is told the order was read but not
                // registered.
                await SendTextMessageAsync(from, "⚠️ Leí tu pedido, pero no pude registrarlo. Un asesor lo revisará.");
            }
        }
        else
        {
            try
            {
                // Without an identified client, the phone is offered to lead capture with the
                // caption as the note, and the order read from the photo is only shown back to the
                // customer and never stored.
                await _leadCapture.CapturarSiEsNuevoAsync(phoneClean, null, "Pedido por foto: " + caption);
            }
            catch (Exception exLead)
            {
                _logger.LogWarning("[WhatsApp foto] no se pudo capturar el prospecto: " + exLead.Message);
            }

            await SendTextMessageAsync(from,
                $"📸 Leí tu pedido:\n\n{resumen}\nUn asesor te contactará para confirmarlo.");
        }
    }

    // ── Descargar media de WhatsApp ──────────────────────────────────────
    // WhatsApp no manda los bytes: manda un id. Un GET a graph.facebook.com
    // devuelve una URL temporal y un GET a esa URL baja el archivo. Las dos
    // llevan el mismo token que ya se usa para responder.
    private async Task<(byte[]? Bytes, string? Mime)> DescargarMediaWhatsAppAsync(string mediaId)
    {
        try
        {
            // First call: the media id resolves to a JSON object holding a temporary url and the
            // real mime_type.
            using var req = new HttpRequestMessage(HttpMethod.Get,
                $"https://graph.facebook.com/v22.0/{mediaId}");
            req.Headers.Authorization = new AuthenticationHeaderValue("Bearer", _metaAccessToken);

            using var resp = await _httpClient.SendAsync(req);
            if (!resp.IsSuccessStatusCode) return (null, null);

            var body = await resp.Content.ReadAsStringAsync();
            using var doc = JsonDocument.Parse(body);

            var url  = doc.RootElement.TryGetProperty("url", out var u)       ? u.GetString()  : null;
            var mime = doc.RootElement.TryGetProperty("mime_type", out var mt) ? mt.GetString() : null;
            // Any failed step, whether a non-success status, a missing url or an exception,
            // returns (null, null), which callers treat the same as an empty download.
            if (string.IsNullOrEmpty(url)) return (null, null);

            using var req2 = new HttpRequestMessage(HttpMethod.Get, url);
            // The temporary URL needs the same bearer token, so it cannot be fetched with a plain
            // anonymous GET.
            req2.Headers.Authorization = new AuthenticationHeaderValue("Bearer", _metaAccessToken);
            using var resp2 = await _httpClient.SendAsync(req2);
            if (!resp2.IsSuccessStatusCode) return (null, null);

            var bytes = await resp2.Content.ReadAsByteArrayAsync();
            return (bytes, mime);
        }
        catch (Exception ex)
        {
            _logger.LogWarning($"[DescargarMediaWhatsApp] {ex.Message}");
            return (null, null);
        }
    }

    // ── Tope de mensajes atendidos por teléfono cada hora ──────────────────
    private static readonly ConcurrentDictionary<string, List<DateTime>> _pedidoEspecial
        = new();

    private static bool PedidoEspecialPermitido(string? tel)
    {
        // Appending an empty string turns a null phone into the empty key, so all null callers
        // share one bucket.
        var lista = _pedidoEspecial.GetOrAdd(tel + "", _ => new List<DateTime>());
        lock (lista)
        {
            // A sliding one-hour window with at most five slots. With accepted messages at 10:00,
            // 10:10, 10:20, 10:30 and 10:40, a sixth at 10:50 is refused, and one at 11:01 is
            // accepted because the 10:00 entry has expired. Refused calls are not recorded.
            lista.RemoveAll(t => t < DateTime.UtcNow.AddHours(-1));
            if (lista.Count >= 5) return false;
            lista.Add(DateTime.UtcNow);
            return true;
        }
    }

    // ── Motor de IA para mensajes de texto ────────────────────────────────
    private async Task ProcesarTextoAsync(string from, string body)
    {
        // The portal assistant runs before the quota check, so messages it handles never take an
        // hourly slot.
        if (await TryAsistenciaAsync(from, body)) return;

        if (!PedidoEspecialPermitido(from))
        {
            _logger.LogWarning("[WhatsApp texto] límite de mensajes por hora alcanzado");
            return;
        }

        _logger.LogInformation("[WhatsApp texto] mensaje recibido ({Largo} caracteres)", body?.Length ?? 0);

        using var cn = new SqlConnection(_connectionString);

        try
        {
            // Creates the history table the first time it is missing; a failure is only logged,
            // and the history query below then throws if the table is still absent.
            await cn.ExecuteAsync(
                @"IF OBJECT_ID('dbo.WhatsAppConversacion', 'U') IS NULL
                  CREATE TABLE dbo.WhatsAppConversacion (
                      Id INT IDENTITY(1,1) PRIMARY KEY,
                      Telefono NVARCHAR(30) NOT NULL,
                      Direccion NVARCHAR(10) NOT NULL,
                      Mensaje NVARCHAR(MAX) NOT NULL,
                      Fecha DATETIME NOT NULL DEFAULT GETDATE())");
        }
        catch (Exception exTb)
        {
            _logger.LogWarning("[WhatsApp texto] no se pudo preparar la tabla de conversación: " + exTb.Message);
        }

        var phoneClean = from.Replace("+", "").Trim();
        if (phoneClean.StartsWith("521")) phoneClean = "52" + phoneClean.Substring(3);

        // Un chofer que reporta un gasto por texto no pasa por la IA comercial.
        try
        {
            // Driver expenses are checked before the pause check, so a driver's expense text is
            // still captured while an agent holds the conversation.
            var (procesado, respuesta) = await _choferGasto.TryCapturarGastoAsync(phoneClean, body, null);
            if (procesado)
            {
                if (!string.IsNullOrEmpty(respuesta))
                    await SendTextMessageAsync(from, respuesta);
                return;
            }
        }
        catch (Exception exGasto)
        {
            _logger.LogWarning("[WhatsApp texto] captura de gasto falló: " + exGasto.Message);
        }

        if (await BotPausadoAsync(from))
        {
            _logger.LogInformation("[WhatsApp texto] bot pausado para este número");
            return;
        }

        // The phone without 521 is used to find the client, but the history rows below are read
        // and written under the raw from value.
        var cliente = (await WhatsAppClienteResolver.ResolverAsync(cn, phoneClean)).Cliente;
        var nombre = cliente?.NombreCompleto ?? "Cliente";
        var empresa = cliente?.Empresa ?? "(sin empresa)";
        int? clienteId = cliente?.BusinessEntityID;

        if (!clienteId.HasValue)
        {
            try
            {
                // Unknown numbers are offered to lead capture with the message as the note, and
                // the AI still answers them, only without any booking or order.
                await _leadCapture.CapturarSiEsNuevoAsync(phoneClean, null, body);
            }
            catch (Exception exLead)
            {
                _logger.LogWarning("[WhatsApp texto] no se pudo capturar el prospecto: " + exLead.Message);
            }
        }

        var vendedor = "tu asesor";
        if (clienteId.HasValue)
        {
            try
            {
                var v = await cn.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 Vendedor FROM dbo.Clientes WHERE BusinessEntityID = @clienteId",
                    new { clienteId });
                if (!string.IsNullOrEmpty(v)) vendedor = v;
            }
            catch { }
        }

        // The ten newest rows are taken by descending Id and then reversed, so the prompt shows
        // them oldest first, with each message cut to 300 characters.
        var historial = (await cn.QueryAsync(
            @"SELECT TOP 10 Direccion, Mensaje FROM dbo.WhatsAppConversacion
              WHERE Telefono = @from ORDER BY Id DESC",
            new { from })).Reverse();
        var contexto = string.Join("\n", historial.Select(h =>
            ((string)h.Direccion).ToUpper() + ": " + Recortar((string)h.Mensaje, 300)));

        // The incoming row is saved after the history is read, so the current message is not in
        // the context block as well as in the "Mensaje del cliente" line.
        await cn.ExecuteAsync(
            "INSERT INTO dbo.WhatsAppConversacion (Telefono, Direccion, Mensaje) VALUES (@from, 'in', @body)",
            new { from, body });

        // The prompt sets the JSON fields that AIServiceResponse is expected to hold (intent,
        // reply, date, time, reason, planta, items, buttons), and the branches below act on those
        // fields.
        var systemPrompt =
            $"Eres el asistente comercial por WhatsApp. Cliente: {(string.IsNullOrEmpty(nombre) ? "Cliente" : nombre)}. " +
            $"Empresa: {(string.IsNullOrEmpty(empresa) ? "(sin empresa)" : empresa)}. " +
            $"Asesor asignado: {(string.IsNullOrEmpty(vendedor) ? "Cliente" : vendedor)}. " +
            $"Hoy es {DateTime.Now:dddd dd/MM/yyyy} y son las {DateTime.Now:HH:mm}. " +
            $"Responde en español, breve y cordial, a {nombre} - {empresa}. " +
            "Devuelve JSON con intent (cita, pedido u otro), reply, date (yyyy-MM-dd), time (HH:mm), reason, planta, " +
            "items (sku, qty, desc) y buttons (id, title).";

        // The customer's message is cut to 1000 characters, and the context block is left out when
        // there is no history yet.
        var prompt = (string.IsNullOrWhiteSpace(contexto) ? "" : "Conversación previa:\n" + contexto + "\n\n") +
                     "Mensaje del cliente: " + Recortar(body, 1000);

        var ai = await _aiService.GetStructuredCompletionAsync<AIServiceResponse>(prompt, systemPrompt);
        if (ai == null)
        {
            _logger.LogWarning("[WhatsApp texto] la IA no devolvió respuesta");
            await SendTextMessageAsync(from, "Disculpa, tuve un problema para atenderte. ¿Me lo repites, por favor?");
            return;
        }

        if (string.IsNullOrWhiteSpace(ai.Reply))
            ai.Reply = "¿En qué te puedo ayudar?";

        // An unknown sender whose reply would have booked or ordered gets a note added that
        // identification is needed; no booking or order is made for them.
        if ((ai.Intent == "cita" && !string.IsNullOrEmpty(ai.Date)) ||
            (ai.Intent == "pedido" && ai.Items != null && ai.Items.Any()))
        {
            if (!clienteId.HasValue)
                ai.Reply = ai.Reply + (ai.Intent == "pedido"
                    ? "\n\nPara registrar pedidos necesito identificarte; un asesor te contactará."
                    : "\n\nPara agendar una cita necesito identificarte; un asesor te contactará.");
        }

        if (ai.Intent == "cita" && !string.IsNullOrEmpty(ai.Date) && clienteId.HasValue)
        {
            try
            {
                // A missing time defaults to 10:00. The text is parsed with es-MX rules first and
                // with the invariant culture as a fallback.
                var textoFecha = ai.Date + " " + (ai.Time ?? "10:00");
                var ok = DateTime.TryParse(textoFecha, CultureInfo.GetCultureInfo("es-MX"), DateTimeStyles.None, out var fecha);
                if (!ok)
                    ok = DateTime.TryParse(textoFecha, CultureInfo.InvariantCulture, DateTimeStyles.None, out fecha);

                string? motivo;
                if (!ok)
                    motivo = "no entendí la fecha";
                else if (fecha < DateTime.Now.AddHours(1) || fecha > DateTime.Now.AddDays(30))
                    motivo = "la fecha está fuera del rango que puedo agendar";
                else if (fecha.DayOfWeek != DayOfWeek.Saturday && fecha.DayOfWeek != DayOfWeek.Sunday &&
                         fecha.Hour >= 9 && fecha.Hour < 18)
                    motivo = CitaPermitida(from) ? null : "ya tienes citas agendadas hoy";
                else
                    motivo = "solo agendo de lunes a viernes en horario de oficina";

                if (motivo != null)
                {
                    ai.Reply = ai.Reply + "\n\n⚠️ No pude agendar la cita: " + motivo + ".";
                }
                else
                {
                    // The event lasts one hour from the requested time, and the returned event id
                    // is shown to the customer as the reference.
                    var eventoId = await _calendar.CrearCitaAsync(
                        nombre + " - " + empresa,
                        $"Asesor: {vendedor}\nMotivo: {Recortar(ai.Reason, 200)}\nWhatsApp: {from}",
                        fecha, fecha.AddHours(1), null);
                    // The slot is recorded only after the calendar call returns. A calendar
                    // exception lands in the catch below and does not count toward the daily cap.
                    RegistrarCita(from);
                    ai.Reply = ai.Reply + $"\n\n📅 Cita agendada para el {fecha:dd/MM/yyyy HH:mm}. Referencia: {eventoId}";
                }
            }
            catch (Exception exCita)
            {
                _logger.LogError(exCita, "[WhatsApp cita] error al crear la cita");
                ai.Reply = ai.Reply + "\n\n⚠️ No pude agendar la cita en este momento; tu asesor te contactará.";
            }
        }
        else if (ai.Intent == "pedido" && ai.Items != null && ai.Items.Any() && clienteId.HasValue)
        {
            // Only items with a quantity from 1 to 10000 and either a SKU or a description are
            // kept, up to 20 of them, with SKU cut to 50 characters and description to 200.
            var items = ai.Items
                .Where(i => i != null && i.Qty >= 1 && i.Qty <= 10000 &&
                            (!string.IsNullOrWhiteSpace(i.Sku) || !string.IsNullOrWhiteSpace(i.Desc)))
                .Take(20)
                .Select(i => new AIOrderItem { Sku = Recortar(i.Sku, 50), Qty = i.Qty, Desc = Recortar(i.Desc, 200) })
                .ToList();

            if (items.Count == 0)
            {
                ai.Reply = ai.Reply + "\n\n⚠️ No pude identificar productos válidos en tu pedido.";
            }
            else
            {
                var planta = "Principal";
                if (!string.IsNullOrWhiteSpace(ai.Planta))
                {
                    try
                    {
                        // The requested plant name is matched as a substring among this client's
                        // plants. No match or a query error keeps "Principal".
                        var p = await cn.QueryFirstOrDefaultAsync<string>(
                            @"SELECT TOP 1 Planta FROM dbo.ClientePlantas
                              WHERE BusinessEntityID = @c AND Planta LIKE '%' + @p + '%'",
                            new { c = clienteId, p = ai.Planta.Trim() });
                        if (!string.IsNullOrWhiteSpace(p)) planta = p;
                    }
                    catch { }
                }

                // The filtered list and the resolved plant replace what the AI returned, so the
                // stored JSON holds only the cleaned values.
                ai.Items = items;
                ai.Planta = planta;

                var json = JsonSerializer.Serialize(new
                {
                    items = ai.Items,
                    via = "whatsapp",
                    original_text = body,
                    cliente_nombre = nombre
                });

                // OUTPUT INSERTED.Id returns the new order id for the confirmation. This insert is
                // outside any try, so a failure here leaves the method before the reply is stored
                // or sent.
                var pedidoId = await cn.ExecuteScalarAsync<int>(
                    @"INSERT INTO dbo.PedidosWhatsApp (BusinessEntityID, Planta, Notas, Json, Fecha)
                      OUTPUT INSERTED.Id
                      VALUES (@clienteId, @planta, @Notas, @Json, GETDATE())",
                    new { clienteId, planta = ai.Planta ?? "Principal", Notas = "Pedido por WhatsApp: " + body, Json = json });

                ai.Reply = ai.Reply + $"\n\n✅ Pedido #{pedidoId} registrado con {items.Count} partida(s).";
            }
        }

        try
        {
            // The reply is stored before it is sent, so the history also holds replies whose
            // delivery later fails.
            await cn.ExecuteAsync(
                "INSERT INTO dbo.WhatsAppConversacion (Telefono, Direccion, Mensaje) VALUES (@from, 'out', @reply)",
                new { from, reply = ai.Reply });
        }
        catch (Exception exOut)
        {
            _logger.LogWarning("[WhatsApp texto] no se pudo guardar la respuesta: {Error}", exOut.Message);
        }

        // Only the first three AI buttons are passed on; SendInteractiveButtonsAsync still dedupes
        // them and falls back to plain text when none are usable.
        if (ai.Buttons != null && ai.Buttons.Any())
            await SendInteractiveButtonsAsync(from, ai.Reply, ai.Buttons.Take(3).ToList());
        else
            await SendTextMessageAsync(from, ai.Reply);
    }

    // ── Tope de citas por teléfono al día ──────────────────────────────────
    private static readonly ConcurrentDictionary<string, List<DateTime>> _citasPorTelefono = new();

    private static bool CitaPermitida(string? tel)
    {
        var lista = _citasPorTelefono.GetOrAdd(tel ?? "", _ => new List<DateTime>());
        lock (lista)
        {
            // At most two bookings per rolling 24 hours. A phone that booked at 09:00 and 15:00 is
            // refused until 09:00 the next day. This method only checks; RegistrarCita records the
            // booking.
            lista.RemoveAll(t => t < DateTime.UtcNow.AddDays(-1));
            return lista.Count < 2;
        }
    }

    private static void RegistrarCita(string? tel)
    {
        var lista = _citasPorTelefono.GetOrAdd(tel ?? "", _ => new List<DateTime>());
        lock (lista)
        {
            lista.Add(DateTime.UtcNow);
        }
    }

    /// <summary>
    /// Null gives an empty string, a string of max characters or fewer comes back unchanged, and a
    /// longer one keeps its first max characters; for example, "abcdef" with max 3 gives "abc".
    /// </summary>
    private static string Recortar(string? s, int max)
    {
        if (!string.IsNullOrEmpty(s))
            return s.Length <= max ? s : s.Substring(0, max);
        return s ?? "";
    }

    // ── Envío a la API de Meta ────────────────────────────────────────────
    private async Task<(bool Ok, string Body)> EnviarPayloadWhatsAppAsync(string phoneNumberId, object payload)
    {
        // The phone-number id chosen by the caller goes into the URL path, and the whole payload
        // is serialized as object so the fields of the anonymous type are written out.
        using var req = new HttpRequestMessage(HttpMethod.Post,
            "https://graph.facebook.com/v22.0/" + phoneNumberId + "/messages");
        req.Headers.Authorization = new AuthenticationHeaderValue("Bearer", _metaAccessToken);
        req.Content = new StringContent(JsonSerializer.Serialize<object>(payload), Encoding.UTF8, "application/json");

        using var resp = await _httpClient.SendAsync(req);
        // A non-success status does not throw; the caller gets false plus Meta's response body for
        // logging, and network exceptions go up to the caller's catch.
        var ok = resp.IsSuccessStatusCode;
        return (ok, await resp.Content.ReadAsStringAsync());
    }

    private static string? WamidDeRespuesta(string? respBody)
    {
        try
        {
            // Reads messages[0].id from a successful send response; an empty body, a different
            // shape or unparsable JSON gives null.
            if (string.IsNullOrWhiteSpace(respBody)) return null;
            using var doc = JsonDocument.Parse(respBody);
            if (doc.RootElement.TryGetProperty("messages", out var msgs) &&
                msgs.ValueKind == JsonValueKind.Array && msgs.GetArrayLength() > 0 &&
                msgs[0].TryGetProperty("id", out var id))
                return id.GetString();
        }
        catch { }
        return null;
    }

    private async Task RegistrarSalienteAsync(string toClean, string tipo, string texto, string? waId)
    {
        // Outgoing messages are recorded only when the chat service is present, and a failure to
        // record is logged without affecting the send result.
        if (_chat == null) return;
        try
        {
            await _chat.RegistrarSalienteAsync(toClean, tipo, texto, waId);
        }
        catch (Exception ex)
        {
            _logger.LogWarning("[WhatsApp chat] no se pudo registrar el saliente: {Error}", ex.Message);
        }
    }

    // Sin "+" y, para México, 521 + 10 dígitos se envía como 52 + 10 dígitos.
    private static string TelefonoEnvio(string? to)
    {
        var tel = (to ?? "").Replace("+", "").Trim();
        // The length check limits the rewrite to 521 followed by exactly ten digits, which is 13
        // characters; any other number keeps its digits and only loses the plus sign and
        // surrounding spaces.
        if (tel.StartsWith("521") && tel.Length == 13)
            tel = "52" + tel.Substring(3);
        return tel;
    }

    // ── Morfling: WhatsApp → asistente del portal ─────────────────────────
    // Si el asistente atiende el mensaje, no pasa al motor de IA genérico.
    public async Task<bool> TryAsistenciaAsync(string from, string body)
    {
        if (_asistencia == null) return false;
        try
        {
            // A null body is passed as an empty string. The assistant's result decides whether the
            // message stops here.
            var r = await _asistencia.TryAsync(from, body ?? "");
            if (!r.Handled) return false;

            // A result with a URL is sent as a link button, using "Abrir" when no label is given;
            // otherwise only a non-empty reply is sent as text.
            if (r.Url != null)
                await SendCtaUrlAsync(from, r.Texto ?? "", r.Boton ?? "Abrir", r.Url);
            else if (!string.IsNullOrEmpty(r.Texto))
                await SendTextMessageAsync(from, r.Texto);
            // Returns true whenever the assistant claims the message, even if nothing was sent, so
            // the AI engine never answers it as well.
            return true;
        }
        catch (Exception ex)
        {
            _logger.LogWarning("[Morfling] falló y cae al motor de IA genérico: {Error}", ex.Message);
            return false;
        }
    }

    // ── Botón de URL ────────────────────────────────────────────────────────
    // El texto del botón se recorta a 20 caracteres.
    // Si WhatsApp lo rechaza, cae a texto común con el enlace.
    public async Task<bool> SendCtaUrlAsync(string to, string body, string botonTexto, string url)
    {
        // The value returned by ObtenerTokenWAPorPaisAsync is used as the phone-number id in the
        // send URL; sending stops when it or the access token is empty.
        var metaPhoneNumberId = await ObtenerTokenWAPorPaisAsync(new HttpContextAccessor().HttpContext, _configuration, _companyContext);
        if (string.IsNullOrEmpty(_metaAccessToken) || string.IsNullOrEmpty(metaPhoneNumberId))
        {
            _logger.LogWarning("[WhatsApp] token o número de WhatsApp no configurado");
            return false;
        }

        try
        {
            var toClean = TelefonoEnvio(to);

            // A body over 4096 characters is cut to 4050 and ended with "...".
            if (body.Length > 4096) body = body.Substring(0, 4050) + "...";

            var payload = new
            {
                messaging_product = "whatsapp",
                recipient_type = "individual",
                to = toClean,
                type = "interactive",
                interactive = new
                {
                    type = "cta_url",
                    body = new { text = body },
                    action = new
                    {
                        name = "cta_url",
                        parameters = new { display_text = botonTexto.Length > 20 ? botonTexto.Substring(0, 20) : botonTexto, url = url }
                    }
                }
            };

            var (ok, respBody) = await EnviarPayloadWhatsAppAsync(metaPhoneNumberId, payload);
            if (!ok)
            {
                _logger.LogWarning("[SendCtaUrlAsync] rechazado por Meta, envío como texto: {Respuesta}", Recortar(respBody, 200));
                // The fallback passes the original to through SendTextMessageAsync with the URL on
                // a new line, so the link still arrives as plain text.
                return await SendTextMessageAsync(to, body + "\n" + url);
            }

            // Logged as text with the full button label in brackets, even though the label sent to
            // Meta may have been cut to 20 characters.
            await RegistrarSalienteAsync(toClean, "text", body + "\n[" + botonTexto + "]", WamidDeRespuesta(respBody));
            return true;
        }
        catch (Exception ex)
        {
            _logger.LogError("[SendCtaUrlAsync] error: {Error}", ex.Message);
            return false;
        }
    }

    // ── Botones interactivos ─────────────────────────────────────────────────
    // Cada título de botón se recorta a 20 caracteres; máximo 3 botones sin
    // títulos repetidos.
    public async Task<bool> SendInteractiveButtonsAsync(string to, string body, List<AIButton> buttons)
    {
        // Same configuration gate as the other send methods; without a phone-number id or token,
        // nothing is sent, not even the plain-text fallback.
        var metaPhoneNumberId = await ObtenerTokenWAPorPaisAsync(new HttpContextAccessor().HttpContext, _configuration, _companyContext);
        if (string.IsNullOrEmpty(_metaAccessToken) || string.IsNullOrEmpty(metaPhoneNumberId))
        {
            _logger.LogWarning("[WhatsApp] token o número de WhatsApp no configurado");
            return false;
        }

        // Títulos y ids recortados a lo que acepta Meta (20 / 256 caracteres).
        var uniqueBtns = (buttons ?? new List<AIButton>())
            .Where(b => b != null && !string.IsNullOrWhiteSpace(b.Title))
            .Select(b => new {
                id    = ((string.IsNullOrWhiteSpace(b.Id) ? b.Title : b.Id)).Substring(0, Math.Min(((string.IsNullOrWhiteSpace(b.Id) ? b.Title : b.Id)).Length, 256)),
                title = b.Title.Trim().Substring(0, Math.Min(b.Title.Trim().Length, 20))
            })
            .GroupBy(b => b.title, StringComparer.OrdinalIgnoreCase)
            .Select(g => g.First())
            .Take(3)
            .ToList();

        // Sin botones válidos o body inválido → texto común
        if (uniqueBtns.Count == 0 || string.IsNullOrWhiteSpace(body) || body.Length > 4096)
            return await SendTextMessageAsync(to, body);

        try
        {
            var toClean = TelefonoEnvio(to);

            var payload = new
            {
                messaging_product = "whatsapp",
                recipient_type    = "individual",
                to                = toClean,
                type              = "interactive",
                interactive       = new
                {
                    type   = "button",
                    body   = new { text = body },
                    action = new
                    {
                        buttons = uniqueBtns.Select(b => new { type = "reply", reply = new { id = b.id, title = b.title } }).ToArray()
                    }
                }
            };

            var (ok, respBody) = await EnviarPayloadWhatsAppAsync(metaPhoneNumberId, payload);
            if (!ok)
            {
                // Cae a texto plano para que el cliente siempre reciba el mensaje
                _logger.LogError($"[SendInteractiveButtonsAsync] Meta rechazó los botones: {Recortar(respBody, 200)}");
                return await SendTextMessageAsync(to, body);
            }

            // The record lists the sent button titles joined with " | " after the body, under the
            // interactive type.
            await RegistrarSalienteAsync(toClean, "interactive", body + "\n[" + string.Join(" | ", uniqueBtns.Select(b => b.title)) + "]", WamidDeRespuesta(respBody));
            return true;
        }
        catch (Exception ex)
        {
            _logger.LogError($"[SendInteractiveButtonsAsync] error: {ex.Message}");
            // Exceptions while building or sending also fall back to plain text, so the customer
            // still gets the body.
            return await SendTextMessageAsync(to, body);
        }
    }

    // ── Envío de texto ────────────────────────────────────────────────────────
    public async Task<bool> SendTextMessageAsync(string to, string message)
    {
        // The configuration check comes before the empty-message check, so a missing token is
        // logged even for empty messages.
        var metaPhoneNumberId = await ObtenerTokenWAPorPaisAsync(new HttpContextAccessor().HttpContext, _configuration, _companyContext);
        if (string.IsNullOrEmpty(_metaAccessToken) || string.IsNullOrEmpty(metaPhoneNumberId))
        {
            _logger.LogWarning("[WhatsApp] token o número de WhatsApp no configurado");
            return false;
        }

        if (string.IsNullOrWhiteSpace(message)) return false;
        // Anything over 4096 characters is cut to 4080 and ended with "...", for a total of 4083.
        if (message.Length > 4096) message = message.Substring(0, 4080) + "...";

        try
        {
            var toClean = TelefonoEnvio(to);

            var payload = new
            {
                messaging_product = "whatsapp",
                to = toClean,
                type = "text",
                text = new { body = message }
            };

            var (ok, respBody) = await EnviarPayloadWhatsAppAsync(metaPhoneNumberId, payload);
            if (!ok)
            {
                _logger.LogError($"[SendTextMessageAsync] Meta rechazó el mensaje: {Recortar(respBody, 200)}");
                return false;
            }

            // Only messages Meta accepted are recorded, together with the message id from its
            // response when one can be read.
            await RegistrarSalienteAsync(toClean, "text", message, WamidDeRespuesta(respBody));
            return true;
        }
        catch (Exception ex)
        {
            _logger.LogError($"[SendTextMessageAsync] error: {ex.Message}");
            return false;
        }
    }
}
}
