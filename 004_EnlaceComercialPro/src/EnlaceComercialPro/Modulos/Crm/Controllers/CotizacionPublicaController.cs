/*
 * Serves anonymous pages for a quote reached through its secret hash: an HTML view, a PDF download
 * and a POST that accepts or rejects the quote. Every action first loads the quote by hash and
 * treats an unknown or expired quote as unavailable. Responding claims the state change through
 * the repository or service before anything is recorded, so concurrent requests yield at most one
 * audit entry and notification. After a successful claim the response is recorded, the pipeline
 * stage may advance (accept only), and the quote's creator is notified through the notification
 * service.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Endpoints PÚBLICOS (anónimos) para que el prospecto vea y responda su cotización.
/// Autenticados únicamente por hash secreto + vigencia. No requieren login.
/// </summary>
[AllowAnonymous]
public class CotizacionPublicaController : Controller
{
    /// <summary>
    /// Services resolved by dependency injection; the controller keeps no state of its own between
    /// requests.
    /// </summary>
    private readonly ICotizacionesAvanzadoService _avanzado;
    private readonly ICotizacionPdfService _pdf;
    private readonly ICotizacionesRepository _repo;
    private readonly IPipelineAvanzadoService _pipeline;
    private readonly INotificacionesService _notif;

    public CotizacionPublicaController(
        ICotizacionesAvanzadoService avanzado,
        ICotizacionPdfService pdf,
        ICotizacionesRepository repo,
        IPipelineAvanzadoService pipeline,
        INotificacionesService notif)
    {
        _avanzado = avanzado;
        _pdf = pdf;
        _repo = repo;
        _pipeline = pipeline;
        _notif = notif;
    }

    /// <summary>
    /// A quote is expired if either limit has passed. For example, VigenciaDias 15 with creation 20
    /// days ago is expired. VigenciaDias 0 or less disables the day-based limit, and a null
    /// HashExpira disables the link-specific limit.
    /// </summary>
    private static bool Expirada(Modelos.Cotizacion c)
        => (c.VigenciaDias > 0 && c.FechaCreacion.AddDays(c.VigenciaDias) < DateTime.UtcNow)
           || (c.HashExpira.HasValue && c.HashExpira.Value < DateTime.UtcNow);

    /// <summary>
    /// Exact, case-sensitive match on the final states. A quote in any of these states can no
    /// longer be answered.
    /// </summary>
    private static bool Cerrada(string estatus)
        => estatus == "Aceptada" || estatus == "Rechazada" || estatus == "Cancelada";

    /// <summary>Página HTML (SSR) con el documento de la cotización.</summary>
    [HttpGet("/cot/{hash}")]
    public async Task<IActionResult> Ver(string hash)
    {
        // The hash is the only credential here. A missing or expired quote gets the same 404
        // message, so the two cases look identical to the visitor.
        var det = await _avanzado.ObtenerPorHashAsync(hash);
        if (det == null || Expirada(det.Cabecera)) return NotFound("Esta liga ya no está disponible.");
        // Uses the per-request CSP nonce if earlier middleware stored one; otherwise an empty
        // string is passed.
        var nonce = HttpContext.Items["CspNonce"] as string ?? "";
        var html = await _pdf.RenderHtmlAsync(det.Cabecera.IdCotizacion, false, hash, nonce, false);
        if (html == null) return NotFound();
        return Content(html, "text/html; charset=utf-8");
    }

    /// <summary>Descarga explícita del PDF.</summary>
    [HttpGet("/cot/{hash}/pdf")]
    [EnableRateLimiting("PublicFormPolicy")]
    public async Task<IActionResult> Pdf(string hash)
    {
        var det = await _avanzado.ObtenerPorHashAsync(hash);
        if (det == null || Expirada(det.Cabecera)) return NotFound("Esta liga ya no está disponible.");

        // Prefers a real PDF attachment. The file name uses FolioWeb when present and falls back
        // to the hash.
        var pdfBytes = await _pdf.GenerarPdfAsync(det.Cabecera.IdCotizacion, true);
        if (pdfBytes != null)
            return File(pdfBytes, "application/pdf", $"Cotizacion_{det.Cabecera.FolioWeb ?? hash}.pdf");

        // Fallback: renderizar HTML inline
        var nonce = HttpContext.Items["CspNonce"] as string;
        // Used only when PDF generation returns null. The same HTML renderer is called with
        // different flags and no hash.
        var html = await _pdf.RenderHtmlAsync(det.Cabecera.IdCotizacion, true, null, nonce, true);
        if (html == null) return NotFound();
        return Content(html, "text/html; charset=utf-8");
    }

    /// <summary>
    /// Respuesta del prospecto: Aceptar (con nombre + consentimiento) o Rechazar.
    /// body: { accion: "aceptar"|"rechazar", nombre?, consentimiento? }
    /// </summary>
    [HttpPost("/cot/{hash}/responder")]
    [EnableRateLimiting("PublicFormPolicy")]
    public async Task<IActionResult> Responder(string hash, [FromBody] RespuestaPublica? req)
    {
        var det = await _avanzado.ObtenerPorHashAsync(hash);
        // Unlike the GET actions, every outcome is JSON with ok=false rather than an HTTP error
        // status. The page script can then show the message.
        if (det == null || Expirada(det.Cabecera)) return Json(new { ok = false, error = "Esta liga ya no está disponible." });
        var cab = det.Cabecera;
        if (Cerrada(cab.Estatus)) return Json(new { ok = false, error = "Esta cotización ya fue cerrada." });

        // Normalizes the action, so " Aceptar " becomes "aceptar". A missing body leaves it empty,
        // which falls through to "Solicitud no válida.".
        var accion = (req?.Accion ?? "").Trim().ToLowerInvariant();
        var ip = HttpContext.Connection.RemoteIpAddress?.ToString();
        var ua = Request.Headers.UserAgent.ToString();

        // Cap UA al largo de columna para no tronar el INSERT
        if (!string.IsNullOrEmpty(ua) && ua.Length > 200) ua = ua.Substring(0, 200);

        var nombre = req?.Nombre?.Trim();
        // Truncates the signer's name to 150 characters, just as the user agent is capped to 200.
        if (!string.IsNullOrEmpty(nombre) && nombre.Length > 150) nombre = nombre.Substring(0, 150);

        if (accion == "aceptar")
        {
            // Refuses acceptance while an approval is still pending, compared case-insensitively.
            if (cab.Estatus.Equals("PendienteAprobacion", StringComparison.OrdinalIgnoreCase))
                return Json(new { ok = false, error = "Esta cotización está pendiente de aprobación. Te notificaremos cuando sea resuelta." });
            // Acceptance needs a non-blank name and consent explicitly true. Consentimiento
            // defaults to false when omitted.
            if (string.IsNullOrWhiteSpace(nombre) || (req?.Consentimiento != true))
                return Json(new { ok = false, error = "Indica tu nombre completo y confirma el consentimiento para firmar." });

            // Pre-claim CAS — debe ir ANTES del auditable.
            // Esta posición garantiza integridad del audit trail: si dos peticiones concurrentes llegan,
            // sólo una gana.
            var claim = await _repo.AceptarAsync(cab.IdCotizacion);
            // A null claim means the state change did not happen. If the repository reports a
            // pending approval, the approval gate is retried. Either way the visitor is told the
            // quote awaits approval.
            if (claim == null && await _repo.AprobacionPendienteAsync(cab.IdCotizacion))
            {
                // Reintenta el gate; si falla, marca la cotización como pendiente de aprobación.
                var gateFallo = false;
                // Any exception from the gate is swallowed. The quote is then marked as pending
                // approval, and errors from that step are ignored too.
                try { await _avanzado.AplicarGateAprobacionAsync(cab.IdCotizacion); } catch { gateFallo = true; }
                if (gateFallo)
                {
                    try { await _repo.MarcarPendienteAprobacionAsync(cab.IdCotizacion); } catch { }
                }
                return Json(new { ok = false, error = "Esta cotización está pendiente de aprobación. Te notificaremos cuando sea resuelta." });
            }
            // A null claim with no pending approval means another request or status change got
            // there first.
            if (claim == null)
                return Json(new { ok = false, error = "Esta cotización ya no puede aceptarse (estado actualizado)." });

            // Ganamos el lock: registramos la respuesta, movemos la etapa y notificamos
            await _avanzado.RegistrarRespuestaPublicaAsync(cab.IdCotizacion, "Aceptada", nombre!, ip, ua, hash, cab.FolioWeb, cab.ImporteTotal, true);
            // The value returned by the claim is passed as the first argument to the stage change.
            // Errors here are swallowed, so a pipeline failure does not block the notification or
            // the ok reply.
            try { await _pipeline.CambiarEtapaAsync(claim.Value, "PropuestaAceptada", $"Respondida por {nombre} desde el enlace público.", default, false, false, true); } catch { }
            await NotificarAsync(cab, $"ACEPTADA por {nombre}");
            return Json(new { ok = true, estatus = "Aceptada" });
        }

        // Rejection needs no name or consent. The name only changes the comment text passed to
        // RechazarAsync.
        if (accion == "rechazar")
        {
            // Pre-claim CAS — igual que en aceptar: posición antes del auditable para garantizar
            // un único registro/notificación en consultas concurrentes.
            if (!await _avanzado.RechazarAsync(cab.IdCotizacion, string.IsNullOrWhiteSpace(nombre) ? "Rechazada desde el enlace público." : $"Respondida por {nombre} desde el enlace público.", "EnlacePublico"))
                return Json(new { ok = false, error = "Esta cotización ya no puede rechazarse." });

            // Consent is recorded as given only when it was sent as true.
            await _avanzado.RegistrarRespuestaPublicaAsync(cab.IdCotizacion, "Rechazada", nombre!, ip, ua, hash, cab.FolioWeb, cab.ImporteTotal, req?.Consentimiento == true);
            await NotificarAsync(cab, "RECHAZADA");
            return Json(new { ok = true, estatus = "Rechazada" });
        }

        return Json(new { ok = false, error = "Solicitud no válida." });
    }

    /// <summary>
    /// JSON body for Responder. Missing properties stay null, or false for Consentimiento.
    /// </summary>
    public class RespuestaPublica
    {
        public string? Accion { get; set; }
        public string? Nombre { get; set; }
        public bool Consentimiento { get; set; }
    }

    /// <summary>
    /// Notifies only when CreadoPor is set. All failures are swallowed, so a notification error
    /// never changes the response already decided.
    /// </summary>
    private async Task NotificarAsync(Modelos.Cotizacion cab, string verbo)
    {
        if (string.IsNullOrWhiteSpace(cab.CreadoPor)) return;
        try
        {
            // The label falls back to a six-digit padded id when FolioWeb is null. For example,
            // quote 42 becomes "COT-000042".
            var url = cab.FolioWeb ?? $"COT-{cab.IdCotizacion:D6}";
            await _notif.EnviarAsync(cab.CreadoPor, "Crm",
                $"Cotización {verbo}: {url}",
                $"{cab.ProspectoNombre ?? "El prospecto"} {verbo}: {url}.",
                $"Entidad:Cotizaciones:{cab.IdCotizacion}",
                "bi-file-text", "info", cab.IdCotizacion);
        }
        catch { }
    }
}
