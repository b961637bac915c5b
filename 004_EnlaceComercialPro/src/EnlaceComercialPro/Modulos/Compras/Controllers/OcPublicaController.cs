/*
 * Serves a token-addressed purchase order to anonymous visitors. Every action first resolves the
 * token through the central link store, turning away unknown links and companies missing from the
 * bridge registry, and marks the response as uncacheable and unindexed. Viewing renders a summary
 * and records a read. The PDF action regenerates the document on each request. Responding
 * validates a JSON body and refuses a second answer. It then stores the answer centrally as the
 * deciding write, and after that writes an instance audit row whose failure is only logged.
 */
using System.Linq;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// Liga pública de la orden de compra: el proveedor abre la OC desde cualquier
/// navegador (sin login) usando el token del correo y puede ver o descargar
/// el PDF. Cada vista queda registrada.
/// </summary>
[AllowAnonymous]
public class OcPublicaController : Controller
{
    /// <summary>
    /// Every not-found case returns this same text, so a bad, expired or replaced token looks the
    /// same as a missing document.
    /// </summary>
    private const string NoDisponible = "Orden de compra no disponible: el enlace es inválido, venció o fue reemplazado por uno más reciente.";

    private readonly IConfiguration _cfg;
    private readonly BridgePoolRegistry _registry;
    private readonly ILogger<OcPublicaController> _log;

    public OcPublicaController(IConfiguration cfg, BridgePoolRegistry registry,
                               ILogger<OcPublicaController> log)
    {
        _cfg = cfg; _registry = registry; _log = log;
    }

    private string Central => _cfg.GetConnectionString("DefaultConnection") ?? "";

    /// <summary>
    /// Returns null both when the token has no link and when the link's company is not in the
    /// registry. Headers are set only when a link is found.
    /// </summary>
    private async Task<OcEnlace?> ResolverAsync(string token)
    {
        var enlace = await OcEnlacePublico.BuscarVigenteAsync(Central, token);
        if (enlace == null || !_registry.Contains(enlace.EmpresaId)) return null;

        // This item is set before any document generation or instance connection in the same
        // request, so code reading it sees the link's company.
        HttpContext.Items["ai_force_instance_id"] = enlace.EmpresaId;
        // no-store keeps the token-bearing response out of caches, and the robots header asks
        // search engines not to index it. no-referrer keeps the token URL out of the Referer
        // header sent to other sites.
        Response.Headers["Cache-Control"] = "no-store";
        Response.Headers["X-Robots-Tag"]  = "noindex, nofollow";
        Response.Headers["Referrer-Policy"] = "no-referrer";
        return enlace;
    }

    [HttpGet("/oc/{token}")]
    [EnableRateLimiting("PublicDocPolicy")]
    public async Task<IActionResult> Ver(string token, [FromServices] IOrdenCompraPdfService svc)
    {
        try
        {
            var enlace = await ResolverAsync(token);
            if (enlace == null) return NotFound(NoDisponible);

            // A null result, such as a document that no longer exists, returns the same
            // not-available message as a bad token.
            var doc = await svc.GenerarAsync(enlace.OcDocumentId);
            if (doc == null) return NotFound(NoDisponible);

            // A read is recorded only after both the link and the document resolved. If recording
            // throws, the catch returns 500 and the page is not shown.
            await OcEnlacePublico.RegistrarVistaAsync(Central, enlace.Id);

            ViewBag.Token   = token;
            ViewBag.Folio   = doc.Folio;
            ViewBag.Proveedor = doc.Proveedor;
            ViewBag.Total   = doc.Total;
            ViewBag.Moneda  = doc.Moneda;
            ViewBag.Anulada = doc.Anulada;
            // The stored answer, its author and its date go to the view, so an order that was
            // already answered can be shown as such.
            ViewBag.Respuesta = enlace.Respuesta;
            ViewBag.RespuestaNombre = enlace.RespuestaNombre;
            ViewBag.RespuestaFecha  = enlace.RespuestaFecha;
            ViewBag.Expira = enlace.Expira;
            return View("OcPublica");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "OC pública");
            return StatusCode(500, "No se pudo abrir la orden de compra.");
        }
    }

    /// <summary>
    /// Descarga o vista del PDF.
    /// </summary>
    [HttpGet("/oc/{token}/pdf")]
    [EnableRateLimiting("PublicDocPolicy")]
    public async Task<IActionResult> Pdf(string token, bool descargar, [FromServices] IOrdenCompraPdfService svc)
    {
        try
        {
            var enlace = await ResolverAsync(token);
            if (enlace == null) return NotFound(NoDisponible);

            var doc = await svc.GenerarAsync(enlace.OcDocumentId);
            if (doc == null) return NotFound(NoDisponible);

            // Without PDF bytes, the HTML rendering is returned even when descargar is true, so no
            // file download happens.
            if (doc.Pdf == null)
                return Content(doc.Html, "text/html; charset=utf-8");

            if (descargar)
                return File(doc.Pdf, "application/pdf", doc.NombreArchivo);

            // File with a name would send the file as an attachment. Setting the header by hand
            // keeps it inline for the browser while still giving the file name.
            Response.Headers["Content-Disposition"] =
                $"inline; filename=\"{doc.NombreArchivo}\"";
            return File(doc.Pdf, "application/pdf");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "OC pública pdf");
            return StatusCode(500, "No se pudo generar el PDF.");
        }
    }

    /// <summary>
    /// Every field is optional here and checked in Responder. Consentimiento is false when absent.
    /// </summary>
    public class RespuestaReq
    {
        public string? Accion { get; set; }   // aceptar | rechazar
        public string? Nombre { get; set; }
        public bool Consentimiento { get; set; }
        public string? Motivo { get; set; }
    }

    /// <summary>
    /// Confirmación del proveedor. Aceptar exige consentimiento explícito;
    /// rechazar exige motivo. Queda registrado en el token y en la auditoría
    /// de la instancia.
    /// </summary>
    [HttpPost("/oc/{token}/responder")]
    [EnableRateLimiting("PublicFormPolicy")]
    public async Task<IActionResult> Responder(string token, [FromBody] RespuestaReq req,
        [FromServices] IOrdenCompraPdfService svc, [FromServices] IConnectionStringAccessor cs)
    {
        // Bodies that are not JSON are refused before any token lookup.
        if (!(Request.ContentType ?? "").StartsWith("application/json", StringComparison.OrdinalIgnoreCase))
            return BadRequest(new { ok = false, error = "Solicitud inválida." });

        try
        {
            var enlace = await ResolverAsync(token);
            if (enlace == null) return Json(new { ok = false, error = NoDisponible });

            // This check reads the link state once. The central write below also returns false
            // when an answer already exists.
            if (!string.IsNullOrEmpty(enlace.Respuesta))
                return Json(new { ok = false, error = $"Esta orden ya fue respondida ({(enlace.Respuesta == "Aceptada" ? "aceptada" : "rechazada")}) por {enlace.RespuestaNombre}. No es necesario responder nuevamente." });

            // The action is normalized, so " Aceptar " becomes "aceptar". Name and reason are
            // trimmed before the length checks, so "  Al " counts as 2 characters and fails.
            var accion = (req?.Accion ?? "").Trim().ToLowerInvariant();
            var nombre = (req?.Nombre ?? "").Trim();
            var motivo = (req?.Motivo ?? "").Trim();

            if (accion != "aceptar" && accion != "rechazar")
                return BadRequest(new { ok = false, error = "Acción inválida." });
            // Validation failures here return 200 with ok=false. Only a bad content type or an
            // unknown action returns 400.
            if (nombre.Length < 3 || nombre.Length > 120)
                return Json(new { ok = false, error = "Ingrese su nombre completo." });
            if (accion == "aceptar" && !(req?.Consentimiento ?? false))
                return Json(new { ok = false, error = "Debe confirmar que revisó la orden de compra." });
            if (accion == "rechazar" && (motivo.Length < 5 || motivo.Length > 500))
                return Json(new { ok = false, error = "Indique el motivo del rechazo (mín. 5 caracteres)." });

            var doc = await svc.GenerarAsync(enlace.OcDocumentId);
            if (doc == null) return Json(new { ok = false, error = NoDisponible });
            // An annulled order can still be rejected; only acceptance is blocked.
            if (doc.Anulada && accion == "aceptar")
                return Json(new { ok = false,
                    error = "La orden de compra fue anulada: ya no puede aceptarla. Si insiste, el rechazo queda registrado." });

            var ip  = HttpContext.GetClientIpAddress();
            var ua  = Request.Headers.UserAgent.ToString();
            var nuevo = accion == "aceptar" ? "Aceptada" : "Rechazada";

            // The reason is stored only for rejections, and one sent with an acceptance is
            // dropped.
            var ok = await OcEnlacePublico.ResponderAsync(
                Central, enlace.Id, nuevo, nombre, accion == "rechazar" ? motivo : null, ip, ua);
            if (!ok) return Json(new { ok = false, error = "Esta orden ya fue respondida (Aceptada o Rechazada) por el proveedor. Sólo tiene un intento por proveedor." });

            // Auditoría cruzada en la instancia (best effort: el registro
            // central ya quedó, ante cualquier fallo aquí no se revierte).
            try
            {
                var usuario = "Proveedor: " + nombre;
                // The name is at most 120 characters, so "Proveedor: " (11) plus the name is at
                // most 131 and is never cut. "Motivo del rechazo: " is 20 characters, so a
                // 500-character reason gives 520 and loses its last 20.
                if (usuario.Length > 300) usuario = usuario[..300];
                var detalle = accion == "aceptar" ? "Aceptación registrada por el proveedor" : "Motivo del rechazo: " + motivo;
                if (detalle.Length > 500) detalle = detalle[..500];

                // The audit goes to the instance database through the injected accessor, not the
                // central one. The connection is disposed when this try block ends.
                await using var cn = Datos.ComprasDatos.Conexion(cs.GetConexionIBC());
                await Datos.ComprasBitacoraDatos.RegistrarRespuestaProveedorAsync(
                    cn, usuario,
                    accion == "aceptar" ? "ACEPTAR OC PROVEEDOR" : "RECHAZO OC PROVEEDOR",
                    enlace.OcDocumentId, doc.Total, detalle,
                    ip.Length > 50 ? ip[..50] : ip);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "OC {Id}: no se pudo escribir auditoría de respuesta de proveedor", enlace.OcDocumentId);
            }

            _log.LogInformation("Proveedor {Accion} OC {Id} (instancia {Empresa}) — {Nombre}, IP {Ip}",
                nuevo, enlace.OcDocumentId, enlace.EmpresaId, nombre, ip);
            // The new state is returned so the page can show the recorded answer.
            return Json(new { ok = true, respuesta = nuevo });
        }
        catch (Exception ex)
        {
            // Any failure outside the audit block, including the central write, returns 500 with
            // an ok=false body.
            _log.LogError(ex, "OC pública responder");
            return StatusCode(500, new { ok = false, error = "No se pudo registrar su respuesta. Intente más tarde." });
        }
    }
}
