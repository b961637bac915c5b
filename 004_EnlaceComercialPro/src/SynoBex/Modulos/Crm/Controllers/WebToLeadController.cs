/*
 * Serves a public lead form, accepts its JSON submission, and either adds a note to a matching
 * prospect or creates a new one, which is then scored, routed and announced. The company comes
 * from the query string and is kept only if the registry recognises it; otherwise the registry
 * default is used. The traffic origin is derived from utm_source. Two endpoints that require a
 * signed-in user build a tracking URL to the form and return it as a QR PNG or as an operator
 * page. Follow-up writes swallow their own errors so a saved prospect is never lost to them, while
 * saving, scoring and routing are not wrapped and can fail the request.
 */
using EnlaceComercialPro.Services.Crm;
using System.Security.Claims;
using System.Linq;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using SynoBex.Services;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Modulos.Crm.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Extensions.Configuration;
using QRCoder;

// =====================================================================
//  WebToLeadController
//
//  Página pública del formulario web-to-lead. Crea un prospecto CRM
//  (CrmProspectos), o reutiliza el existente por correo, y avisa al
//  responsable. El formulario NO pregunta por el origen; el origen viaja
//  TODO en la URL:
//    /lead?utm_source=facebook&utm_medium=cpc&utm_campaign=mayo-2025
//    /lead?utm_source=linkedin&utm_medium=social&utm_campaign=demo
//    /lead?utm_source=qr&utm_medium=offline&utm_campaign=congreso
//
//  /lead/qr genera un PNG con un QR hacia /lead con las UTM elegidas y
//  /lead/qr-gen es el panel para armarlo. Ambos exigen sesión (fail-closed).
// =====================================================================
namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Anonymous access is granted to the whole class, so the QR endpoints must check authentication
/// themselves at the top of each action; removing those checks would expose them publicly.
/// </summary>
[AllowAnonymous]
public class WebToLeadController : Controller
{
    /// <summary>
    /// Persists the new prospect and returns its id, which every later step of the submission
    /// depends on.
    /// </summary>
    private readonly IPipelineRepository _repo;
    /// <summary>
    /// Computes and stores the lead score for a saved prospect id.
    /// </summary>
    private readonly ILeadScoringService _scoring;
    /// <summary>
    /// Picks an owner for the prospect; a blank result sends the alert to the lead managers
    /// instead.
    /// </summary>
    private readonly ILeadRoutingService _routing;
    /// <summary>
    /// Automation engine that receives the new-prospect trigger with its payload dictionary.
    /// </summary>
    private readonly IAutomationEngineService _engine;
    /// <summary>
    /// Notification sender used for the owner, recurring-contact and unassigned-lead alerts.
    /// </summary>
    private readonly INotificacionesService _notif;
    /// <summary>
    /// Opens the connections used for direct data calls: OpenConnection for prospect updates and
    /// OpenEcpConnection for the manager-role query.
    /// </summary>
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Read only to resolve the configured public base URL for links and QR targets.
    /// </summary>
    private readonly IConfiguration _cfg;
    // Registro multi-empresa: mapa ?emp= → empresa.
    private readonly BridgePoolRegistry _registry;

    /// <summary>
    /// All dependencies come from DI; the dedup service is injected per action through FromServices
    /// instead.
    /// </summary>
    public WebToLeadController(IPipelineRepository repo, ILeadScoringService scoring, ILeadRoutingService routing, IAutomationEngineService engine, INotificacionesService notif,
                               ICrmDbContext db, IConfiguration cfg, BridgePoolRegistry registry)
    {
        _repo = repo; _scoring = scoring; _routing = routing; _engine = engine; _notif = notif;
        _db = db; _cfg = cfg; _registry = registry;
    }

    // `/lead` es una página pública (AllowAnonymous): la empresa llega en la URL
    // (?emp=). Whitelist por BridgePoolRegistry.Contains → NO se aceptan valores
    // arbitrarios como EmpresaId; cualquier otro valor da null.
    private string? EmpresaValida(string? emp)
    {
        // Null becomes an empty string and surrounding spaces are removed, so " acme " and "acme"
        // are checked against the registry as the same key.
        emp = (emp ?? "").Trim();
        // A blank value never reaches the registry and yields null, which lets callers fall back
        // with ??.
        if (emp.Length == 0) return null;
        // Only a value the registry contains is returned unchanged; a lookup exception is treated
        // as "not allowed" and also yields null.
        try { return _registry.Contains(emp) ? emp : null; }
        catch { return null; }
    }

    /// <summary>
    /// Fallback company when the link carries none or an unknown one; a missing default or a blank
    /// EmpresaId gives null.
    /// </summary>
    private string? EmpresaDefault()
    {
        // The null-conditional guards a registry with no default, and any exception also ends in
        // null, so callers never need a try.
        try { var id = _registry.GetDefault()?.EmpresaId; return string.IsNullOrWhiteSpace(id) ? null : id; }
        catch { return null; }
    }

    // Estampa en el prospecto recién creado la empresa de origen.
    // Best-effort: nunca frena el alta del lead.
    private async Task EstamparOrigenAsync(int idProspecto, string? origen)
    {
        // Ids of zero or less and a blank origin are skipped, so a failed save or an unresolved
        // company causes no write.
        if (idProspecto <= 0 || string.IsNullOrWhiteSpace(origen)) return;
        // Errors are swallowed because the prospect already exists at this point and the
        // submission should still report success.
        try
        {
            // Each best-effort write opens and disposes its own short-lived connection rather than
            // sharing one across steps.
            using var db = _db.OpenConnection();
            await Datos.ProspectosCrmDatos.ActualizarOrigenAsync(db, idProspecto, origen!);
        }
        catch { }
    }

    /// <summary>
    /// The company tied to the current request, as resolved by the GetEmpresaPublica extension,
    /// used to preselect the QR panel; any failure gives null.
    /// </summary>
    private string? EmpresaActual()
    {
        try
        {
            // The conditional access covers a missing HttpContext, for example when the controller
            // is used outside a request.
            var ctx = HttpContext;
            return ctx?.GetEmpresaPublica();
        }
        catch { return null; }
    }

    /// <summary>
    /// Trims and truncates; blank input becomes null. For example "  Ana  " gives "Ana", and a
    /// 150-character name with max 100 keeps its first 100 trimmed characters.
    /// </summary>
    private static string? Cap(string? s, int max)
        => string.IsNullOrWhiteSpace(s) ? null : (s.Trim().Length > max ? s.Trim()[..max] : s.Trim());

    /// <summary>
    /// Maps utm_source to the Origen label stored on the prospect; matching is done on a trimmed,
    /// lower-cased copy.
    /// </summary>
    private static string? OrigenDesdeUtm(string? src)
    {
        // Lower-casing first means "FORM" and "Form" both hit the "Formulario CRM" case.
        var s = (src ?? "").Trim().ToLowerInvariant();
        // "formulario" y equivalentes aterrizan en la campaña "Formulario CRM".
        if (s is "formulario" or "crm" or "form" or "direct" or "direct entry") return "Formulario CRM";
        // Website-style sources share the "Sitio web" label.
        if (s is "website" or "web" or "website-home" or "sitio" or "home") return "Sitio web";
        // Sin coincidencia: "Utm <SLUG>" con solo letras y dígitos del utm_source.
        if (!string.IsNullOrWhiteSpace(s))
            return "Utm " + new string(s.ToUpperInvariant().Where(char.IsLetterOrDigit).Take(20).ToArray());
        // Only reached when utm_source is null or blank, so a form opened without tracking
        // parameters still gets an origin.
        return "Formulario web";
    }

    // ============================================================
    // GET /lead  — la página pública del formulario
    // ============================================================
    [HttpGet("/lead")]
    public IActionResult Formulario()
    {
        // The per-request CSP nonce placed in HttpContext.Items under CspNonceKey; an empty string
        // is used when none was set.
        var nonce = HttpContext.Items[Endpoints.CorsExtension.CspNonceKey] as string ?? "";
        // The nonce is spliced into the inline script tag so a nonce-based Content-Security-Policy
        // lets the form script run.
        return Content(FormularioHtml(nonce), "text/html; charset=UTF-8");
    }

    // ============================================================
    // GET /lead/qr  →  QR (PNG) hacia /lead con las UTM elegidas
    // ============================================================
    // `source` → utm_source (default "qr"), `medium` → utm_medium (default
    // "offline"), `campaign` → utm_campaign, `emp` (opcional, whitelist) → utm_emp.
    // size = px por módulo, acotado a 4..33.
    [HttpGet("/lead/qr")]
    [Microsoft.AspNetCore.RateLimiting.DisableRateLimiting]
    public IActionResult Qr(string? source = "qr", string? medium = "offline",
                            string? campaign = null, string? emp = null, int size = 12)
    {
        // SEGURIDAD: /lead/qr exige sesión (fail-closed).
        if (User?.Identity?.IsAuthenticated != true)
            return Challenge();
        // The encoded URL carries utm_source/medium/campaign and, only for a whitelisted company,
        // utm_emp.
        var url    = UrlLeadConUtm(source, medium, campaign, emp);
        // Pixels per QR module, clamped: size=50 becomes 33, size=1 becomes 4, and the default 12
        // stays 12.
        var px     = Math.Clamp(size, 4, 33);
        // Both the generator and the QR data are disposable, hence the using declarations.
        using var gen  = new QRCoder.QRCodeGenerator();
        // Error-correction level Q tolerates roughly a quarter of damaged codewords, which suits
        // printed codes that may be scuffed.
        using var data = gen.CreateQrCode(url, QRCoder.QRCodeGenerator.ECCLevel.Q);
        // PngByteQRCode renders straight to PNG bytes using the clamped pixels-per-module value.
        var png        = new QRCoder.PngByteQRCode(data).GetGraphic(px);
        // The PNG is returned inline with image/png so the panel can display it or download it.
        return File(png, "image/png");
    }

    // ============================================================
    // GET /lead/qr-gen  →  PANEL para armar el QR de campaña
    // ============================================================
    [HttpGet("/lead/qr-gen")]
    [Microsoft.AspNetCore.RateLimiting.DisableRateLimiting]
    public IActionResult QrGen()
    {
        // SEGURIDAD: igual que /lead/qr, EXIGE sesión (fail-closed).
        if (User?.Identity?.IsAuthenticated != true)
            return Challenge();
        // An empty string stands for "no current company" so the placeholder substitution always
        // receives text.
        var empActual  = EmpresaActual() ?? "";
        // Same base-URL fallback as UrlLeadConUtm: the configured public URL without a trailing
        // slash, otherwise the scheme and host of this request.
        var pubBase    = Request.GetPublicBaseUrl(_cfg)?.TrimEnd('/') ?? $"{Request.Scheme}://{Request.Host}";
        // Read the same way as in Formulario, so the panel's style and script tags carry this
        // request's nonce.
        var nonce      = HttpContext.Items[Endpoints.CorsExtension.CspNonceKey] as string ?? "";
        // Company, base URL and nonce are passed into the page template, which encodes them before
        // inserting.
        return Content(QrGenHtml(empActual, pubBase, nonce), "text/html; charset=UTF-8");
    }

    // ============================================================
    // Helper: arma la URL de /lead con utm_source/medium/campaign y,
    // si la empresa pasa la whitelist, utm_emp.
    // ============================================================
    private string UrlLeadConUtm(string? source, string? medium, string? campaign, string? emp = null)
    {
        // Host público: el configurado; si no hay, el del request actual.
        var baseUrl = Request.GetPublicBaseUrl(_cfg)?.TrimEnd('/') ?? $"{Request.Scheme}://{Request.Host}";
        // Trailing slashes were trimmed from the base, so this never produces a double slash
        // before "lead".
        var b = $"{baseUrl}/lead";
        // Collects key=value pairs in call order, so the URL always lists source, medium,
        // campaign, then emp.
        var qs = new List<string>();
        // Caps each value at 100 characters, URL-escapes it and skips blanks. For example,
        // campaign "Feria Norte" becomes "utm_campaign=Feria%20Norte", and a blank medium adds
        // nothing.
        void P(string k, string? v) { var x = Cap(v, 100); if (!string.IsNullOrWhiteSpace(x)) qs.Add($"{k}={Uri.EscapeDataString(x)}"); }
        P("utm_source", source);
        P("utm_medium", medium);
        P("utm_campaign", campaign);
        // A company rejected by EmpresaValida arrives as null, which P skips, so unknown values
        // never appear in the URL.
        P("utm_emp", EmpresaValida(emp)); // opcional: la campaña queda atribuida a esa empresa
        // With no usable parameters the bare /lead address is returned, with no trailing "?".
        return qs.Count > 0 ? b + "?" + string.Join("&", qs) : b;
    }

    // ============================================================
    // POST /lead  — recibe el alta desde el formulario o el script
    // ============================================================
    public class WebLeadReq
    {
        /// <summary>
        /// Bound from the JSON body; the page script sends camelCase names such as nombre and
        /// utmSource, which ASP.NET Core's default web JSON options match case-insensitively.
        /// </summary>
        public string? Nombre      { get; set; }
        public string? Empresa     { get; set; }
        public string? Correo      { get; set; }
        public string? Telefono    { get; set; }
        public string? Mensaje     { get; set; }
        public string? Website     { get; set; }   // honeypot
        /// <summary>
        /// UTM values are copied by the page script from its own query string, so they are as
        /// trustworthy as any client input and are capped again on the server.
        /// </summary>
        public string? UtmSource   { get; set; }
        public string? UtmMedium   { get; set; }
        public string? UtmCampaign { get; set; }
        public string? UtmTerm     { get; set; }
        public string? UtmContent  { get; set; }
        /// <summary>
        /// Filled from document.referrer by the page script; it is only stored as text with the UTM
        /// parts.
        /// </summary>
        public string? Referrer    { get; set; }
        // Empresa del enlace (?emp=). Whitelist en el servidor.
        public string? Emp         { get; set; }
    }

    /// <summary>
    /// Public POST that shares the form's path; the named rate-limit policy throttles it, while the
    /// QR endpoints opt out of rate limiting.
    /// </summary>
    [HttpPost("/lead")]
    [EnableRateLimiting("PublicFormPolicy")]
    [IgnoreAntiforgeryToken]
    public async Task<IActionResult> Enviar([FromBody] WebLeadReq req, [FromServices] IProspectoDedupService dedup)
    {
        // honeypot: un bot llena el campo oculto; un humano no
        if (!string.IsNullOrWhiteSpace(req?.Website))
            return Json(new { ok = true, mensaje = "Gracias." });

        // The name is the only required field; it is capped at 100 before the blank check, so
        // whitespace-only input counts as missing.
        var nombre  = Cap(req?.Nombre, 100);
        // Returned as 400 with an error field, which the page script shows in its error line.
        if (string.IsNullOrWhiteSpace(nombre))
            return BadRequest(new { ok = false, error = "Tu nombre es obligatorio." });

        // Capping happens before validation, so a 250-character address is cut to 200 and then
        // checked.
        var correo  = Cap(req?.Correo, 200);
        if (!string.IsNullOrWhiteSpace(correo))
        {
            // A loose shape check: "ana@mail" is rejected for lacking a dot, while "a.b@c" passes;
            // stricter validity is not enforced.
            if (!correo.Contains('@') || !correo.Contains('.'))
                return BadRequest(new { ok = false, error = "El correo no es válido." });
        }
        // Phone numbers are only trimmed and capped at 30; no format is checked.
        var telefono = Cap(req?.Telefono, 30);
        var empresa = Cap(req?.Empresa, 200);
        // Capped at 1000 on the server, even though the page's textarea limits input to 800.
        var mensaje = Cap(req?.Mensaje, 1000);

        // At least one contact channel is required; without an e-mail the dedup step below is
        // skipped entirely.
        if (string.IsNullOrWhiteSpace(correo) && string.IsNullOrWhiteSpace(telefono))
            return BadRequest(new { ok = false, error = "Necesitamos tu correo o tu teléfono para ver tu solicitud." });

        // El origen de la visita va TODO en UTM (utm_source / utm_medium / utm_campaign):
        // el formulario ya NO pregunta "cómo supiste" — el enlace trae la campaña.
        var origen      = OrigenDesdeUtm(req?.UtmSource);
        // Collects the raw tracking parts, each capped at 100, for the human-readable note and
        // comment text.
        var utmPartes = new List<string>();
        // Unlike the QR helper, values are not URL-escaped here because the result is stored as
        // text, not used as a URL.
        void utmPushSafeC(string k, string? v) { var x = Cap(v, 100); if (!string.IsNullOrWhiteSpace(x)) utmPartes.Add($"{k}={x}"); }
        utmPushSafeC("utm_source", req?.UtmSource);
        utmPushSafeC("utm_medium", req?.UtmMedium);
        utmPushSafeC("utm_campaign", req?.UtmCampaign);
        utmPushSafeC("utm_term", req?.UtmTerm);
        utmPushSafeC("utm_content", req?.UtmContent);
        utmPushSafeC("referrer", req?.Referrer);
        // Empty when no tracking part survived, and the later steps test its length or blankness
        // before using it.
        var utms        = utmPartes.Count > 0 ? $"utm_{string.Join("&utm_", utmPartes)}" : "";

        // Empresa por URL (?emp=), whitelist contra el registry (puede ser null).
        var empLead    = EmpresaValida(req?.Emp);

        // Dedup por correo: si ya existe el prospecto, se le agrega una nota,
        // se avisa a su responsable y no se crea uno nuevo.
        if (!string.IsNullOrWhiteSpace(correo))
        {
            // Stays null when the lookup throws, so a dedup failure falls through to creating a
            // new prospect rather than rejecting the lead.
            int? existente = null;
            try
            {
                // Candidates are searched within the link's company, or the default one; no id is
                // excluded and both open and closed prospects are considered.
                var cand = await dedup.BuscarDuplicadosAsync(new DedupQuery
                {
                    Correo=correo, Telefono=telefono, Nombre=nombre, Empresa=empresa,
                }, excluirId: null, soloDe: null, empresaOrigen: empLead ?? EmpresaDefault());
                // The first candidate in the service's order with a score of at least 50 wins.
                // With candidates scored 40 then 80, the 80 one is reused; with only 40, a new
                // prospect is created.
                existente = cand.FirstOrDefault(x => x.Score >= 50)?.IdProspecto;
            }
            catch { }

            // Reuse path: nothing new is created, and the existing record gets a note and its
            // owner is alerted.
            if (existente.HasValue)
            {
                var idExistente = existente.Value;
                // The note records the server's local time as dd/MM/yyyy HH:mm, the message or
                // "(sin mensaje)", and the tracking text only when there is any.
                var nota = string.Concat(new[]
                {
                    "Nuevo contacto por el formulario web ",
                    DateTime.Now.ToString("dd/MM/yyyy HH:mm"),
                    ": ",
                    string.IsNullOrWhiteSpace(mensaje) ? "(sin mensaje)" : mensaje,
                    utms.Length > 0 ? " · " + utms : ""
                });
                // Stays null if either call fails, which silently skips the owner alert.
                string? responsable = null;
                try
                {
                    // The note insert and the owner lookup share one connection, and the note is
                    // written before the owner is read.
                    using var db = _db.OpenConnection();
                    await Datos.ProspectosCrmDatos.AgregarNotaAsync(db, idExistente, nota);
                    responsable = await Datos.ProspectosCrmDatos.ObtenerResponsableAsync(db, idExistente);
                }
                catch { }

                // The alert goes only when an owner was found; the call is started without await,
                // so the response does not wait for delivery.
                if (!string.IsNullOrWhiteSpace(responsable) && _notif != null)
                    _notif.EnviarAsync(responsable, "crm_prospecto_recurrente", "Prospecto existente volvió a escribir: " + nombre, nota,
                                       "/crm?panel=pipeline&id=" + idExistente.ToString(), "Normal", "CrmProspecto", idExistente);

                // Same reply as a new lead, so the visitor cannot tell whether an existing record
                // matched.
                return Json(new { ok = true, mensaje = "¡Listo! Recibimos tu solicitud. Te contactaremos pronto." });
            }
        }

        // Only identity, contact data, origin and "Abierto" status go into the insert; comments,
        // campaign and company are written afterward.
        var dto = new ProspectoReq
        {
            Nombre = nombre,
            Empresa = empresa,
            Correo = correo,
            Telefono = telefono,
            Origen = origen,
            Estatus = "Abierto"
        };
        // Not wrapped in a try, so a failure here fails the request; "WebToLead" is passed as the
        // responsible user of the insert.
        var idProspecto = await _repo.GuardarAsync(dto, usuario: "WebToLead");

        // Tags the new prospect with the link's company, or the registry default when the link has
        // none or an unknown one.
        await EstamparOrigenAsync(idProspecto, empLead ?? EmpresaDefault());

        // Joins the tracking text and "Mensaje: …" with " · ", dropping blank parts; with no UTM
        // data and message "Hola" the result is "Mensaje: Hola".
        var comentario = string.Join(" · ", new[] { utms, (string.IsNullOrWhiteSpace(mensaje) ? null : $"Mensaje: {mensaje}") }.Where(x => !string.IsNullOrWhiteSpace(x)));
        // Capped at 200 here, while the same campaign is capped at 100 inside the tracking text.
        var campana = Cap(req?.UtmCampaign, 200);
        // The update is skipped when there is neither comment nor campaign, avoiding a write that
        // would store only nulls.
        if (!string.IsNullOrWhiteSpace(comentario) || !string.IsNullOrWhiteSpace(campana))
        {
            try
            {
                using var db = _db.OpenConnection();
                // Writes the comment and campaign onto the just-created id in one call.
                await Datos.ProspectosCrmDatos.ActualizarComentariosCampanaAsync(db, idProspecto, comentario, campana);
            }
            catch { /* best-effort: no bloquea el alta */ }
        }

        // Scoring runs before routing, and both are awaited, so routing sees a prospect that
        // already has a score.
        await _scoring.CalcularYGuardarAsync(idProspecto);
        // probar is false, so the assignment is applied; a null or blank owner selects the
        // manager-alert branch below.
        var ownerUser = await _routing.AsignarAutomaticamenteAsync(idProspecto, forzar: false);

        // The trigger is started without await; its payload passes the same id under both
        // idProspecto and campaignSlot, and an empty string when there is no owner.
        _engine.EvaluarTriggerAsync(
            Plataforma.Modelos.EventosTrigger.CrmProspectoNuevo,
            new() {
                ["idProspecto"]    = idProspecto,
                ["nombre"]         = nombre,
                ["empresa"]        = empresa ?? "",
                ["origen"]         = origen,
                ["assignedUser"]   = ownerUser ?? "",
                ["toNotificar"]    = "CrmProspecto",
                ["campaignSlot"]   = idProspecto,
            });

        // Exactly one branch alerts: the assigned owner, or else every lead manager.
        if (!string.IsNullOrWhiteSpace(ownerUser))
        {
            // The body uses "—" for a missing company and falls back from e-mail to phone; the
            // message line appears only when a message exists.
            _notif.EnviarAsync(
                ownerUser,
                "crm_prospecto_asignado",
                $"Nuevo prospecto: {nombre}",
                string.Concat(new[] { "🏢 ", empresa ?? "—", " · ", correo ?? telefono ?? "", mensaje != null ? $"\n> {mensaje}" : "" }),
                $"/crm?panel=pipeline&id={idProspecto}",
                "Normal",
                "CrmProspecto",
                idProspecto);
        }
        else
        {
            // Sin responsable asignado: avisar a los usuarios con rol de gerencia de leads.
            try
            {
                // Manager users are read through a separate connection from OpenEcpConnection, not
                // the prospect connection.
                using var db = _db.OpenEcpConnection();
                // Returns one user name per row; an empty result means nobody is alerted.
                var admins = await Datos.UsuariosCrmDatos.ActivosConRolAsync(db, Datos.UsuariosCrmDatos.RolesGerenciaLeads);
                // Each manager gets a priority "Alta" notification linking to the inbox; a query
                // error stops all of them, and the catch swallows it.
                foreach (var u in admins)
                    _notif.EnviarAsync(
                        u,
                        "crm_prospecto_sin_asignar",
                        $"🚀 Lead web sin asignar: {nombre}",
                        string.Concat(new[] { "🏢 ", empresa ?? "—", "\nOrigen: ", origen, mensaje != null ? $"\n> {mensaje}" : "" }),
                        "/crm?panel=crm-inbox",
                        "Alta",
                        "CrmProspecto",
                        idProspecto);
            }
            catch { }
        }

        // The visitor gets this success once the prospect is saved, scored and routed, whether or
        // not the follow-up writes and alerts succeeded.
        return Json(new { ok = true, mensaje = "¡Listo! Recibimos tu solicitud. Te contactaremos pronto." });
    }

    // ============================================================
    //  Página pública /lead
    // ============================================================
    private static string FormularioHtml(string nonce) => """
<!doctype html>
<html lang="es">
<head>
<meta charset="utf-8">
<meta name="viewport" content="width=device-width,initial-scale=1">
<title>Cuéntanos sobre tu proyecto | SynoBex</title>
<style>
  body{margin:0;font-family:'Helvetica Neue',Arial,Helvetica,sans-serif;background:#f5f6fa;color:#1a1a2e;}
  .wrap{max-width:560px;margin:48px auto;padding:0 20px;}
  .card{background:#fff;border-radius:14px;box-shadow:0 8px 30px rgba(0,0,0,.09);padding:32px 30px;}
  h1{font-family:Georgia,Cambria,serif;font-size:26px;color:#1a1a2e;margin:0 0 6px;letter-spacing:-.3px;line-height:1.2;}
  .sub{color:#888;font-size:14px;margin:0 0 24px;line-height:1.5;}
  label{display:block;font-size:12px;font-weight:700;letter-spacing:.7px;text-transform:uppercase;color:#555;margin:0 0 6px;}
  input,select,textarea{width:100%;padding:11px 12px;border:1px solid #d7dbe2;border-radius:8px;font:inherit;font-size:14px;background:#fff;color:#1a1a2e;box-sizing:border-box;}
  input:focus{outline:none;border-color:#4f8ef7;box-shadow:0 0 0 3px rgba(79,142,247,.15);}
  .campo{margin:0 0 14px;}
  .hp{position:absolute;left:-9999px;opacity:0;height:0;width:0;overflow:hidden;}
  .btn{width:100%;border:0;background:linear-gradient(135deg,#1a1a2e,#4f8ef7);color:#fff;border-radius:8px;padding:14px;font:inherit;font-weight:700;font-size:15px;cursor:pointer;letter-spacing:.2px;}
  .btn:disabled{opacity:.6;cursor:wait;}
  .ok{text-align:center;padding:30px 10px;}
  .ok .check{font-size:52px;}
  .ok h2{color:#1a1a2e;font-family:Georgia,Cambria,serif;margin:10px 0 6px;}
  .ok p{color:#666;line-height:1.5;}
  .err{color:#c0392b;font-size:13px;margin:0 0 12px;min-height:16px;}
  .foot{text-align:center;margin-top:18px;font-size:12px;color:#999;}
</style>
</head>
<body>
<div class="wrap">
  <div class="card">
    <div id="form">
      <h1>Cuéntanos sobre tu proyecto</h1>
      <p class="sub">Déjanos tus datos y un asesor te contactará. Es rápido y sin compromiso.</p>
      <p class="err" id="err"></p>
      <div class="campo"><label>Nombre *</label><input id="nombre" maxlength="100" autocomplete="name"></div>
      <div class="campo"><label>Empresa</label><input id="empresa" maxlength="100" autocomplete="organization"></div>
      <div class="campo"><label>Correo</label><input id="correo" type="email" maxlength="200" autocomplete="email"></div>
      <div class="campo"><label>Teléfono</label><input id="telefono" maxlength="30" autocomplete="tel"></div>
      <div class="campo"><label>¿En qué podemos ayudarte?</label><textarea id="mensaje" rows="3" maxlength="800"></textarea></div>
      <input class="hp" id="website" tabindex="-1" autocomplete="off">
      <button class="btn" id="btn" onclick="enviar()">Enviar</button>
      <div class="foot">Tus datos los usa solo SynoBex para atenderte. Aviso de privacidad al dorso.</div>
    </div>
    <div class="ok" id="ok" style="display:none">
      <div class="check">✅</div>
      <h2>¡Gracias! Recibimos tu solicitud</h2>
      <p>Un asesor te contactará pronto. Si tu consulta es urgente,
      escríbenos por <a href="https://wa.me/5215550000000?text=Hola%2C%20quiero%20apps%20para%20mi%20equipo%20de%20campo">WhatsApp</a>
      o a <a href="mailto:info@contacto.example">info@contacto.example</a>.</p>
    </div>
  </div>
</div>
<script nonce="
""" + nonce + """
">
async function enviar(){
  var err = document.getElementById('err');
  var btn = document.getElementById('btn');
  var nombre = document.getElementById('nombre').value.trim();
  var correo = document.getElementById('correo').value.trim();
  var tel = document.getElementById('telefono').value.trim();
  if(!nombre){ err.textContent='Escribe tu nombre.'; return; }
  if(!correo && !tel){ err.textContent='Déjanos tu correo o tu teléfono.'; return; }
  if(correo && (correo.indexOf('@')<0 || correo.indexOf('.')<0)){ err.textContent='Revisa el correo.'; return; }
  err.textContent='';
  btn.disabled=true; btn.textContent='Enviando…';
  var p = new URLSearchParams(location.search);
  var body = {
    nombre:nombre,
    empresa:document.getElementById('empresa').value.trim(),
    correo:correo, telefono:tel,
    mensaje:document.getElementById('mensaje').value.trim(),
    website:document.getElementById('website').value.trim(),
    utmSource:p.get('utm_source')||'', utmMedium:p.get('utm_medium')||'',
    utmCampaign:p.get('utm_campaign')||'', utmTerm:p.get('utm_term')||'',
    utmContent:p.get('utm_content')||'', referrer:document.referrer||'',
    emp:p.get('emp')||p.get('empresa')||p.get('utm_emp')||''
  };
  try{
    var r = await fetch('/lead',{method:'POST',headers:{'Content-Type':'application/json'},body:JSON.stringify(body)});
    var d = await r.json();
    if(!r.ok || !d.ok){ err.textContent=d.error||'No se pudo enviar. Intenta de nuevo.'; btn.disabled=false; btn.textContent='Enviar'; return; }
    document.getElementById('form').style.display='none';
    document.getElementById('ok').style.display='block';
  }catch(e){ err.textContent='Error de conexión. Intenta de nuevo.'; btn.disabled=false; btn.textContent='Enviar'; }
}
</script>
</body>
</html>
""";

    // ============================================================
    //  /lead/qr-gen — panel interactivo
    // ============================================================
    private static string JsEnc(string s) => System.Text.Encodings.Web.JavaScriptEncoder.Default.Encode(s ?? "");

    /// <summary>
    /// Fills the operator page by plain string replacement after it is built. The nonce is
    /// HTML-encoded for the attribute context, and the company value goes through JavaScriptEncoder
    /// before it lands in the inline script.
    /// </summary>
    private static string QrGenHtml(string empActual, string pubBase, string nonce)
    {
        // A raw string literal keeps quotes and braces as written, so the only dynamic parts are
        // the double-underscore markers replaced below.
        var html = """
<!doctype html>
<html lang="es">
<head>
<meta charset="utf-8">
<meta name="viewport" content="width=device-width,initial-scale=1">
<title>QR de campaña | SynoBex</title>
<style nonce="__NONCE__">
  *{-webkit-print-color-adjust:exact;print-color-adjust:exact;}
  body{margin:0;font-family:'Helvetica Neue',Arial,Helvetica,sans-serif;background:#f5f6fa;color:#1a1a2e;}
  .wrap{max-width:1080px;margin:26px auto;padding:0 20px;}
  .card{background:#fff;border-radius:14px;box-shadow:0 8px 30px rgba(0,0,0,.09);padding:26px 28px;}
  h1{font-family:Georgia,Cambria,serif;font-size:25px;color:#1a1a2e;margin:0 0 4px;letter-spacing:-.3px;}
  .sub{color:#888;font-size:13px;margin:0 0 18px;line-height:1.5;}
  label{display:block;font-size:11px;font-weight:700;letter-spacing:.7px;text-transform:uppercase;color:#555;margin:0 0 5px;}
  input,select{width:100%;padding:10px 11px;border:1px solid #d7dbe2;border-radius:8px;font:inherit;font-size:14px;background:#fff;color:#1a1a2e;box-sizing:border-box;}
  input:focus,select:focus{outline:none;border-color:#4f8ef7;box-shadow:0 0 0 3px rgba(79,142,247,.15);}
  /* v1.4.112: tooltips y formularios estandarizados (BUGS/IMP) */
  .ttip{display:inline-flex;align-items:center;justify-content:center;width:15px;height:15px;border-radius:50%;background:#4f8ef7;color:#fff;font-size:10px;font-weight:800;cursor:help;margin-left:6px;vertical-align:middle;}
  #cap,#prev{position:relative;}
  #cap::after,#prev::after{content:attr(data-g);display:none;position:absolute;left:0;top:100%;z-index:5;width:100%;box-sizing:border-box;margin-top:5px;background:#1a1a2e;color:#fff;font-size:11.5px;line-height:1.55;font-weight:400;padding:10px 12px;border-radius:8px;box-shadow:0 8px 24px rgba(0,0,0,.2);}
  #cap:hover::after,#prev:hover::after,#cap:focus::after,#prev:focus::after{display:block;}
  #cap,#prev{scroll-behavior:smooth;}
  .g{display:grid;grid-template-columns:1fr 1fr;gap:14px;}
  .campo{margin:0 0 14px;}
  .out{background:#f6f7fb;border:1px solid #e6e8ef;border-radius:10px;padding:14px 16px;}
  .lab{font-size:13px;font-weight:700;color:#1a5276;word-break:break-all;line-height:1.6;}
  .hint{color:#888;font-size:11px;margin-top:6px;}
  .urlbox{margin-top:12px;font-size:11px;color:#555;word-break:break-all;background:#fff;border:1px dashed #d7dbe2;border-radius:8px;padding:8px 10px;}
  .btns{display:flex;gap:8px;margin-top:12px;flex-wrap:wrap;}
  .btn{border:0;background:linear-gradient(135deg,#1a1a2e,#4f8ef7);color:#fff;border-radius:8px;padding:10px 16px;font:inherit;font-weight:700;font-size:13px;cursor:pointer;}
  .btn.sec{background:#fff;color:#1a1a2e;border:1px solid #d7dbe2;}
  .prev{text-align:center;padding:20px;background:#f6f7fb;border:1px solid #e6e8ef;border-radius:12px;width:100%;box-sizing:border-box;}
  .prev img{width:260px;height:260px;display:block;margin:0 auto 10px;border-radius:8px;background:#fff;}
  .prev .nm{font-size:13px;font-weight:700;color:#1a5276;word-break:break-all;}
  .err{color:#c0392b;font-size:12px;min-height:16px;margin-top:8px;}
  #out-view,#sub-view{display:none;}
</style>
</head>
<body>
<div class="wrap">
  <div class="card">
    <div id="form">
      <h1>QR dinámico de campaña</h1>
      <p class="sub">La página no pregunta cómo supiste un nombre comercial al llegar:
        TODO nombre comercial viaja en la URL (utm_source / utm_medium / utm_campaign). Cada credencial = un
        enlace distinto. Mismo medio, tanto par de QR distinto, tantas veces como lo necesites si ya está impreso.
		        QR = empresa escogida (?ecp= de la lentry) + empresa de
        la credencial × UTM. <em>IMPORTANT: QR de SÍ = 100% dinámico toda la vida</em> (cada reimpresión se actualiza solo, sin re-emitir QRs).</p>
      <p class="sub" id="prev_status" style="color:#c07800"></p>

      <div class="campo">
        <label>Canal seleccionado<span class="ttip" data-g="Origen del nombre comercial: facebook, linkedin, email-list, cotiza-type, qr. Se guarda en utm_source y aparece en el CRM, EmpresaCampanas y KPIs. Cada campaña lleva el suyo.">i</span></label>
        <select id="source">
          <option value="facebook">Facebook</option>
          <option value="linkedin">LinkedIn corporativo</option>
          <option value="linkedin-promo">LinkedIn Promoción</option>
          <option value="linkedin-organico">LinkedIn Organico</option>
          <option value="email-list">Email list eCommerce</option>
          <option value="email-bf">Email eCommerce BlackFriday</option>
          <option value="cotiza-type">Cotizador CotizaType</option>
          <option value="qr">QR genérico</option>
        </select>
      </div>

      <div class="campo">
        <label>Medio del envío<span class="ttip" data-g="Canal físico o de aviso: email, whatsapp, telegram, qr, offline. Se guarda en utm_medium y define cómo llega el leadge.">i</span></label>
        <select id="medium">
          <option value="">— Sin especificar —</option>
          <option value="email">Email</option>
          <option value="whatsapp">WhatsApp</option>
          <option value="telegram">Telegram</option>
          <option value="qr">Código QR</option>
          <option value="print">Impresión física</option>
          <option value="offline">Offline (feria, evento)</option>
          <option value="linkedin">LinkedIn</option>
          <option value="facebook">Facebook</option>
        </select>
      </div>

      <div class="campo">
        <label>Nombre comercial (campaign)<span class="ttip" data-g="Etiqueta de la campaña, en minúsculas sin espacios (usa '-'). Identifica el QR/impresión; aparece como campaña. Ej: cpe, black-friday, weekend-cyber.">i</span></label>
        <input id="campaign" maxlength="120" value="QR-dinamico">
        <div class="hint">Ej: <code>qr-smart-pos</code> — smart Retail · <code>lic-dealer</code> — Licencia dealer · <code>qr-presentacion</code> — qr en Excel</div>
      </div>

        <!-- v1.4.113: content/term/empresa se mandan AUTOMÁTICOS (no se piden al
          operador): content = Formulario CRM, term = Utm <nombre corto del canal>,
          empresa = la empresa que selecciona del lentry. Antes el operador los comentaba. -->

      <div class="out">
        <div class="lab" id="urlOut">—</div>
        <div class="urlbox" id="urlBox">—</div>
      </div>

	      <div class="campo">
	        <label>Empresa del QR<span class="ttip" data-g="Qué CRM aparece destino bajo Smart5. Mercadeo usa esta etiqueta (alta y por lead) para CLASIFICAR las previsiones en las campanas de Smart5. Una empresa por campana/QR; el interesado NUNCA ve cuál es.">i</span></label>
	        <select id="empRouter">
	          <option value="eb" selected>velnoVex</option>
	          <option value="soluciones">Soluciones</option>
	          <option value="ecp">SynoBex</option>
	        </select>
	        <div class="hint" id="empHint">Al que cae este QR: velnoVex, Soluciones Comerciales o SynoBex.</div>
	      </div>
      <div class="campo" style="margin-top:10px">
        <label>Tamaño / calidad<span class="ttip" data-g="Tapólogo del PNG, en píxeles por lado. 4 = ultrawebs; 33 = calidad A4 para papel comercial; máx. 50 MB server-side (el límite lo marca el trazado, no el formato).">i</span></label>
        <select id="size">
          <option value="4">8 px / web ligero (4 MB)</option>
          <option value="16">16 px / web (540 KB)</option>
          <option value="33" selected>33 px / A4 (80 KB)</option>
        </select>
      </div>

      <div class="btns">
        <button type="button" class="btn" id="genBtn">Generar QR</button>
        <button type="button" class="btn" id="cpBtn">Copiar link</button>
        <button type="button" class="btn sec" id="dlBtn">Descargar PNG</button>
        <button type="button" class="btn sec" id="prBtn">🖨️ Imprimir</button>
        <!-- v1.4.113: se retiraron Copiar CAPTION, caption, WhatsApp/Telegram/
             WebPush y Facebook PUSH — ya no aplican: la página no pregunta origen
             (todo viene en la URL) ni es un canal a presionar. Lo que mandaba
             mercadeo es el propio área de promoción que escoja la empresa: se imprime
             el QR y se escanea. El CRM ve el link; mercadeo no expone nada. -->
      </div>
      <div class="err" id="err"></div>
    </div>

    <div id="out-view">
      <h1>✅ QR de campaña listo</h1>
      <p class="sub" id="subtitle">El QR ya lleva las UTM de tu campaña. A imprimir o compartir.</p>
      <div class="prev" id="prev"></div>
      <div style="text-align:center;color:#888;font-size:12px;margin-top:10px;">Imprime, cambia utm_campaign y reimprime si quieres la siguiente versión (esta URL cuesta el mismo).</div>
    </div>
    <div id="sub-view"></div>
  </div>
</div>
<script nonce="__NONCE__">
(function(){
        var z = __QR_GEN_EMPDEFAULT__; // (nota: el placeholder real se sustituye al final con C#)
})();
</script>
</body>
</html>
""";
        // Local alias so the replacement chain reads as one encoder applied to each script value.
        var esc = JsEnc;
        return html
            .Replace("__NONCE__", System.Net.WebUtility.HtmlEncode(nonce ?? ""))
            .Replace("__QR_GEN_EMPDEFAULT__", esc(empActual))
            .Replace("__QR_GEN_PUBBASE__", esc(pubBase));
    }
}
