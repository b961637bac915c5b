/*
 * Serves the CRM chat screen and its JSON endpoints. Every action that takes a phone number from
 * the client first asks the chat service whether the current user may act on that contact, and
 * answers 403 if not. Replies and templates are sent only to contacts who have not opted out, and
 * free text only while the 24-hour window is open. A successful human send, or a manual take-over,
 * pauses the automated assistant for a fixed span; the chat service holds the pause state, and the
 * history and bot endpoints return it.
 */
using System;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

// Plataforma de chat (CRM + Campañas).
[Route("Crm/WhatsApp")]
[Authorize(Policy = "Crm.Read")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CRM.WhatsApp", "CrmConfiguracion.CampanasWa")]
public class WhatsAppChatController : Controller
{
    /// <summary>
    /// Chat service: it does the access checks, conversation and history reads, window and opt-out
    /// lookups, and stores the bot pause state.
    /// </summary>
    private readonly IWhatsAppChatService _svc;
    /// <summary>
    /// Sends text and template messages and reports success as a bool. A false result is passed to
    /// the client as ok=false with an error text.
    /// </summary>
    private readonly IWhatsAppService _wa;
    /// <summary>
    /// Lists stored templates and syncs them from the provider.
    /// </summary>
    private readonly IWhatsAppPlantillasService _plant;

    public WhatsAppChatController(IWhatsAppChatService svc, IWhatsAppService wa, IWhatsAppPlantillasService plant)
    {
        _svc = svc;
        _wa = wa;
        _plant = plant;
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewBag.CurrentPage = "Campanas";
        return View("~/Views/Crm/WhatsAppChat/Index.cshtml");
    }

    /// <summary>
    /// The single pause span passed to PausarBotAsync by Responder, Plantilla and Bot, so all three
    /// pause the bot for the same three hours.
    /// </summary>
    private static readonly TimeSpan BotPausaAsesor = TimeSpan.FromHours(3); // Toma humana

    private const string MsgSinAcceso = "No tienes acceso a esta conversación: el contacto no está asignado a ti.";

    /// <summary>
    /// This runs before any read or write on a contact. A false result always ends the action with
    /// 403 and MsgSinAcceso.
    /// </summary>
    private Task<bool> PuedeAsync(string telefono) => _svc.PuedeSobreTelefonoAsync(telefono, User.FiltroDuenoCrm());

    /// <summary>
    /// Stamps the stored time as UTC without shifting it, so the JSON value carries a UTC marker
    /// for the browser. A null value stays null.
    /// </summary>
    private static DateTime? ComoUtc(DateTime? fecha) =>
        fecha.HasValue ? DateTime.SpecifyKind(fecha.Value, DateTimeKind.Utc) : null;

    [HttpGet("api/conversaciones")]
    public async Task<IActionResult> Conversaciones()
    {
        // There is no per-phone check here. The user is handed to the service together with the
        // request.
        var conv = await _svc.ListarConversacionesAsync(User.FiltroDuenoCrm());
        return Json(new { ok = true, rows = conv });
    }

    [HttpGet("api/historial")]
    public async Task<IActionResult> Historial([FromQuery] string telefono)
    {
        // A blank phone gets 400 before any service call, including the access check.
        if (string.IsNullOrWhiteSpace(telefono)) return BadRequest(new { ok = false, error = "Falta teléfono." });
        // El historial también se restringe a los contactos accesibles.
        if (!await PuedeAsync(telefono)) return StatusCode(403, new { ok = false, error = MsgSinAcceso });
        // These four reads run one after another and build the panel state: the messages, whether
        // free text is allowed, whether the contact opted out, and when the pause ends.
        var msgs = await _svc.HistorialAsync(telefono);
        var ventana = await _svc.VentanaAbiertaAsync(telefono);
        var optOut = await _svc.EstaOptOutAsync(telefono);
        var pausadoHasta = await _svc.BotPausadoHastaAsync(telefono);
        return Json(new { ok = true, mensajes = msgs, ventanaAbierta = ventana, optOut, botPausadoHasta = ComoUtc(pausadoHasta) });
    }

    // Baja SERVER-TO-SERVER: el handler confía en el número del JSON,
    // así que toda ruta que lea `telefono` del cliente debe verificar defensa
    // viva antes de tocarlo (un asesor solo da baja a los suyos).
    [HttpPost("api/optout")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> OptOut([FromBody] OptOutReq req)
    {
        // The req?. guard also covers a missing or unparseable body. Past this line req is
        // non-null.
        if (string.IsNullOrWhiteSpace(req?.Telefono)) return BadRequest(new { ok = false, error = "Falta teléfono." });
        if (!await PuedeAsync(req.Telefono)) return StatusCode(403, new { ok = false, error = MsgSinAcceso });
        // The signed-in user's name goes only into the detail text. The recorded user is the
        // system constant.
        await _svc.RegistrarOptOutAsync(req.Telefono, idProspecto: null,
            motivo: $"Baja manual por {User.Identity?.Name}", origen: AppConstants.System.SYSTEM_USER);
        return Json(new { ok = true });
    }

    [HttpPost("api/responder")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("UploadPolicy")]
    public async Task<IActionResult> Responder([FromBody] ResponderReq req)
    {
        // The checks run in a fixed order. Missing data or text over 4096 characters gets 400, no
        // access gets 403, and opt-out or a closed window gets 200 with ok=false and a flag the
        // client can branch on. For example, 5000 characters is rejected before any service call.
        if (string.IsNullOrWhiteSpace(req?.Telefono) || string.IsNullOrWhiteSpace(req.Texto))
            return BadRequest(new { ok = false, error = "Faltan datos." });
        if (req.Texto.Length > 4096) return BadRequest(new { ok = false, error = "Mensaje demasiado largo." });
        if (!await PuedeAsync(req.Telefono)) return StatusCode(403, new { ok = false, error = MsgSinAcceso });
        if (await _svc.EstaOptOutAsync(req.Telefono)) return Ok(new { ok = false, optOut = true, error = "El cliente dio de baja." });
        if (!await _svc.VentanaAbiertaAsync(req.Telefono))
            return Ok(new { ok = false, requierePlantilla = true, error = "La ventana de 24 h está cerrada. Envía una plantilla." });
        var ok = await _wa.SendTextMessageAsync(req.Telefono, req.Texto);
        // Al enviar un mensaje humano, la IA se pausa para evitar
        // respuestas contradictorias del bot.
        if (ok) await _svc.PausarBotAsync(req.Telefono, BotPausaAsesor, User.Identity?.Name);
        return Json(new { ok, error = ok ? null : "No se pudo enviar (¿token/número no configurado?)." });
    }

    [HttpGet("api/plantillas")]
    public async Task<IActionResult> Plantillas([FromQuery] bool soloAprobadas = true)
    {
        // Templates are not tied to a contact, so there is no access check. By default only
        // approved ones are listed.
        var ps = await _plant.ListarAsync(soloAprobadas);
        return Json(new { ok = true, rows = ps });
    }

    [HttpPost("api/plantillas/sincronizar")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> SincronizarPlantillas()
    {
        // This role check comes on top of the class-level policy and permissions, which non-admins
        // pass too.
        if (!User.IsInRole(AppConstants.Roles.Admin)) return StatusCode(403, new { ok = false, error = "Solo administradores." });
        var (ok, n, error) = await _plant.SincronizarAsync();
        return Json(new { ok, total = n, error });
    }

    [HttpPost("api/plantilla")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("UploadPolicy")]
    public async Task<IActionResult> Plantilla([FromBody] PlantillaReq req)
    {
        if (string.IsNullOrWhiteSpace(req?.Telefono) || string.IsNullOrWhiteSpace(req.Nombre))
            return BadRequest(new { ok = false, error = "Faltan datos." });
        // Templates skip the window check on purpose: they are the way to reach a contact once the
        // window has closed. Opt-out still blocks them.
        if (!await PuedeAsync(req.Telefono)) return StatusCode(403, new { ok = false, error = MsgSinAcceso });
        if (await _svc.EstaOptOutAsync(req.Telefono)) return Ok(new { ok = false, optOut = true, error = "El cliente dio de baja." });
        var ok = await _wa.SendTemplateMessageAsync(req.Telefono, req.Nombre,
            string.IsNullOrWhiteSpace(req.Idioma) ? "es" : req.Idioma, req.Parametros);
        // Una campaña saliente también es contacto humano: pausa la IA.
        if (ok) await _svc.PausarBotAsync(req.Telefono, BotPausaAsesor, User.Identity?.Name);
        return Json(new { ok, error = ok ? null : "No se pudo enviar la plantilla." });
    }

    // Asesor toma o devuelve la conversación al bot.
    [HttpPost("api/bot")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Bot([FromBody] BotReq req)
    {
        if (string.IsNullOrWhiteSpace(req?.Telefono)) return BadRequest(new { ok = false, error = "Falta teléfono." });
        if (!await PuedeAsync(req.Telefono)) return StatusCode(403, new { ok = false, error = MsgSinAcceso });
        if (req.Pausar)
            await _svc.PausarBotAsync(req.Telefono, BotPausaAsesor, User.Identity?.Name);
        else
            await _svc.ReanudarBotAsync(req.Telefono);
        // The pause state is read back after the change, so the client shows what the service now
        // holds rather than what was asked for.
        var hasta = await _svc.BotPausadoHastaAsync(req.Telefono);
        return Json(new { ok = true, botPausadoHasta = ComoUtc(hasta) });
    }

    /// <summary>
    /// Request bodies. Binding can leave every string null, which is why each action checks it
    /// before use.
    /// </summary>
    public class OptOutReq { public string? Telefono { get; set; } }
    public class ResponderReq { public string? Telefono { get; set; } public string? Texto { get; set; } }
    public class PlantillaReq { public string? Telefono { get; set; } public string? Nombre { get; set; } public string? Idioma { get; set; } public string[]? Parametros { get; set; } }
    /// <summary>
    /// Pausar defaults to false, so a body without it resumes the bot.
    /// </summary>
    public class BotReq { public string? Telefono { get; set; } public bool Pausar { get; set; } }
}
