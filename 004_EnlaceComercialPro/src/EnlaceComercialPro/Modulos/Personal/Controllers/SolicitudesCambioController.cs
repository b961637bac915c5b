/*
 * Serves HR endpoints that act on one person's record change requests: listing them, streaming a
 * receipt, approving, rejecting, marking as transcribed, and producing a data-entry link. Each
 * action opens the connection from the injected accessor and hands the work to the static
 * SolicitudesCambioService. Res turns the status and message it returns into the HTTP reply. Any
 * exception is logged with the ids and answered with a generic 500 message, so exception details
 * stay out of the response body.
 */
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// Aprobación y rechazo de las solicitudes de cambio de los expedientes de personal.
/// </summary>
[Authorize(Policy = nameof(PoliticasAcceso.Interno))]
[RequiresPermission("Nomina", "Empleados.Alta", "Empleados.Expedientes")]
[RequierePersonal]
[ApiController]
[Route("api/rrhh/expedientes")]
public class SolicitudesCambioController : ControllerBase
{
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IConfiguration _config;
    private readonly ILogger<SolicitudesCambioController> _log;
    /// <summary>
    /// Shared text for every 500 reply; the exception itself goes only to the log.
    /// </summary>
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    /// <summary>
    /// Falls back to "desconocido" when the request has no identity name, so service calls and log
    /// entries always get a non-null user.
    /// </summary>
    private string Usuario => User.Identity?.Name ?? "desconocido";

    public SolicitudesCambioController(IPersonalConnectionAccessor cs, IConfiguration config, ILogger<SolicitudesCambioController> log)
    {
        _cs = cs; _config = config; _log = log;
    }

    /// <summary>
    /// The approval body may be absent entirely, in which case a null Confirmacion is passed on.
    /// </summary>
    public sealed class AprobarDto
    {
        public string? Confirmacion { get; set; }
    }

    public sealed class RechazarDto
    {
        public string? Motivo { get; set; }
    }

    [HttpGet("{id:int}/solicitudes")]
    public async Task<IActionResult> Lista(int id)
    {
        // Whatever ListarAsync returns for the person id goes back directly as JSON.
        try { return Ok(await SolicitudesCambioService.ListarAsync(_cs.GetConexionIBC(), id)); }
        catch (Exception ex) { _log.LogError(ex, "SolicitudesCambio.Lista persona={Persona}", id); return StatusCode(500, new { mensaje = MsgError }); }
    }

    [HttpGet("{id:int}/solicitudes/{sid:int}/comprobante")]
    public async Task<IActionResult> Comprobante(int id, int sid)
    {
        try
        {
            var (ruta, mime, archivo) = await SolicitudesCambioService.ComprobanteRutaAsync(_cs.GetConexionIBC(), id, sid);
            // A null path from the service means no receipt for that person and request, so the
            // reply is 404 rather than a file error.
            if (ruta == null) return NotFound(new { mensaje = "Comprobante no disponible." });
            // nosniff keeps the browser on the MIME type the service gave, and inline with an
            // escaped file name lets the receipt open in the tab.
            Response.Headers["X-Content-Type-Options"] = "nosniff";
            Response.Headers["Content-Disposition"] = $"inline; filename={Uri.EscapeDataString(archivo)}";
            return PhysicalFile(ruta, mime);
        }
        catch (Exception ex) { _log.LogError(ex, "SolicitudesCambio.Comprobante {Sol}", sid); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>
    /// Si la solicitud llegó por el bot, solo un administrador o quien tenga el rol de Nómina o Personal
    /// puede aprobarla en nombre de la persona.
    /// </summary>
    [ValidateAntiForgeryToken]
    [HttpPost("{id:int}/solicitudes/{sid:int}/aprobar")]
    public async Task<IActionResult> Aprobar(int id, int sid, [FromBody] AprobarDto? d)
    {
        try
        {
            var cs = _cs.GetConexionIBC();
            var telefonoBot = await SolicitudesCambioService.TelefonoDelBotAsync(cs, id, sid);
            // The bot path is taken only when the service returns exactly "bot"; any other value,
            // null included, falls through to the regular AprobarAsync.
            if (telefonoBot == "bot")
            {
                // This check applies on top of the class-level permission filter: a user who
                // passed that filter still gets 403 here unless they are an administrator or have
                // the Nomina or Personal role.
                if (!User.EsAdministrador() && !User.IsInRole("Nomina") && !User.IsInRole("Personal"))
                    return StatusCode(403, new { mensaje = "No tienes permisos para aprobar desde el teléfono del empleado." });

                // Resolved per request instead of through the constructor, so a missing
                // registration yields 503 here rather than failing controller creation.
                var rostroServicio = HttpContext.RequestServices.GetService<EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroServicio>();
                if (rostroServicio == null) return StatusCode(503, new { mensaje = "El servicio de WhatsApp no está disponible." });

                // Carpeta de documentos de la empresa.
                var carpeta = EnlaceComercialPro.Modulos.Personal.Helpers.DocumentosServicio
                    .rutaBaseEmpresa(_config, _cs.Empresa, 7) + Path.DirectorySeparatorChar;
                var res = await SolicitudesCambioService.AprobarComoBotAsync(cs, rostroServicio, carpeta, id, sid, Usuario, d?.Confirmacion);
                // Only a 200 result is logged as an approval made on the person's behalf.
                if (res.Status == StatusCodes.Status200OK) _log.LogInformation("Solicitud de cambio aprobada en nombre de persona {Persona} por {Usuario} (trabajador del bot)", id, Usuario);
                return Res(res);
            }

            var r = await SolicitudesCambioService.AprobarAsync(cs, id, sid, d?.Confirmacion, Usuario);
            return Res(r);
        }
        catch (Exception ex) { _log.LogError(ex, "SolicitudesCambio.Aprobar {Sol}", sid); return StatusCode(500, new { mensaje = MsgError }); }
    }

    [ValidateAntiForgeryToken]
    [HttpPost("{id:int}/solicitudes/{sid:int}/capturado")]
    public async Task<IActionResult> Capturado(int id, int sid)
    {
        try
        {
            // Marks the request as transcribed by the current user, with the same result mapping
            // as approval and rejection.
            var r = await SolicitudesCambioService.TranscripcionAsync(_cs.GetConexionIBC(), id, sid, Usuario);
            return Res(r);
        }
        catch (Exception ex) { _log.LogError(ex, "SolicitudesCambio.Capturado {Sol}", sid); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>
    /// Genera el enlace para que la persona capture sus datos.
    /// </summary>
    [ValidateAntiForgeryToken]
    [HttpPost("{id:int}/enlace-datos")]
    public async Task<IActionResult> EnlaceDatos(int id)
    {
        try
        {
            var (telefono, error) = await SolicitudesCambioService.EnviarEnlaceDatosAsync(_cs.GetConexionIBC(), _cs.Empresa, id, Usuario);
            // A null phone means no link could be made; the service's error text is returned as
            // 400.
            if (telefono == null) return BadRequest(new { mensaje = error });

            // URL pública del bot por si Datos se navega fuera de la misma red que el servidor.
            var publica = HttpContext.RequestServices.GetService<EnlaceComercialPro.Modulos.Asistencia.Servicios.IWhatsAppRelay>()?.UrlPublica();
            // With no relay registered, or no public URL from it, the link uses this request's
            // scheme and host, and the publica flag reports false.
            var baseUrl = publica ?? $"{Request.Scheme}://{Request.Host}";
            // The phone is escaped as one path segment, e.g. "a b+c" becomes "a%20b%2Bc".
            var url = $"{baseUrl}/Personal/Datos/{Uri.EscapeDataString(telefono)}";
            _log.LogInformation("Enlace de datos generado para persona {Persona} por {Usuario}", id, Usuario);
            // horas is a fixed 15 in the reply; nothing in this method enforces an expiry.
            return Ok(new { ok = true, url, horas = 15, publica = publica != null });
        }
        catch (Exception ex) { _log.LogError(ex, "SolicitudesCambio.EnlaceDatos persona={Persona}", id); return StatusCode(500, new { mensaje = MsgError }); }
    }

    [ValidateAntiForgeryToken]
    [HttpPost("{id:int}/solicitudes/{sid:int}/rechazar")]
    public async Task<IActionResult> Rechazar(int id, int sid, [FromBody] RechazarDto? d)
    {
        try
        {
            // A missing body or Motivo passes null through to RechazarAsync.
            var r = await SolicitudesCambioService.RechazarAsync(_cs.GetConexionIBC(), id, sid, d?.Motivo, Usuario);
            return Res(r);
        }
        catch (Exception ex) { _log.LogError(ex, "SolicitudesCambio.Rechazar {Sol}", sid); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>
    /// A 200 result adds ok = true; every other status is passed through unchanged with just the
    /// message.
    /// </summary>
    private IActionResult Res(SolicitudesCambioService.Resultado r) =>
        r.Status == 200 ? Ok(new { ok = true, mensaje = r.Mensaje }) : StatusCode(r.Status, new { mensaje = r.Mensaje });
}
