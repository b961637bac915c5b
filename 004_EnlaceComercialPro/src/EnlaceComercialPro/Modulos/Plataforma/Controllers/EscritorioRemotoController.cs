/*
 * Handles supervised remote-desktop support and leaves all session work to
 * EscritorioRemotoServicio. A user with explicit consent requests a session, which returns a link
 * and password. The agent installer is then downloaded anonymously with a token, streamed as the
 * stored executable followed by a configuration trailer holding the site URL and that token. An
 * admin technician connects by machine code, sessions are ended through FinalizarSesion, and
 * supervisors review the log through Sesiones. Actions pass the caller name, and where they log
 * origin, the connection IP and the CF-Connecting-IP header.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    [Authorize(Policy = "Interno")]
    [RequiresPermission("EscritorioRemoto")]
    [Route("escritorio-remoto")]
    public class EscritorioRemotoController : Controller
    {
        private readonly EscritorioRemotoServicio _svc;
        public EscritorioRemotoController(EscritorioRemotoServicio svc) { _svc = svc; }

        /// <summary>
        /// Caller name, or an empty string when there is no identity; passed to the service as the
        /// acting user.
        /// </summary>
        private string Yo => User?.Identity?.Name ?? "";
        /// <summary>
        /// Client IP header added by Cloudflare when the request passes through it; an empty string
        /// when absent, and always sent together with the connection's RemoteIpAddress.
        /// </summary>
        private string CfIp => Request.Headers["CF-Connecting-IP"].ToString();

        /// <summary>
        /// Body returned with 400 when consent is missing, shared by Session and Conectar; a new
        /// object is built on each access.
        /// </summary>
        private static object Consentimiento => new
        {
            error = "consentimiento_requerido",
            message = "Esta función toma el control del equipo del usuario y queda registrada con el motivo indicado. " +
                          "Pídele autorización antes de continuar."
        };

        [HttpGet("")]
        public IActionResult Index()
        {
			ViewData["Title"] = "Escritorio Remoto";
			return View("EscritorioRemoto");
		}

        // Solicita una sesión remota → enlace y contraseña para el usuario.
        [HttpPost("session")]
        [ValidateAntiForgeryToken]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> Session([FromBody] SessionReq req)
        {
            // A null body or Consentimiento false is refused before any session is created.
            if (req == null || !req.Consentimiento)
                return BadRequest(Consentimiento);
            var enlace = await _svc.CrearSesionAsync(req, Yo, Request.Scheme, Request.Host.ToString(),
                HttpContext.Connection.RemoteIpAddress, CfIp);
            return Json(enlace);
        }

        // Descarga anónima del instalador adaptado (valida el token de la página).
        [HttpGet("descargar-agente")]
        [AllowAnonymous]
        public async Task<IActionResult> DescargarAgente(string token)
        {
            // PrepararDescarga checks the token; a non-null mensaje ends the request with its code
            // (400 as BadRequest, any other via StatusCode), otherwise michi is the installer file
            // path.
            var (mensaje, code, michi) = _svc.PrepararDescarga(token);
            if (mensaje != null) return code == 400 ? BadRequest(mensaje) : StatusCode(code, mensaje);

            var sWebUrl = Request.Scheme + "://" + Request.Host.ToString() + "/";
            byte[] cfg = EnlaceComercialPro.Modulos.Plataforma.Servicios.EscritorioRemotoServicio.ConfigTrailer(sWebUrl, token);
            var fi = new FileInfo(michi);

            Response.ContentType = "application/vnd.microsoft.portable-executable";
            Response.Headers["Content-Disposition"] = "attachment; filename=\"EnlaceRDS-Setup.exe\"";
            // Both the file and the trailer are written to the body, so the length must be their
            // sum; the file is copied first and the trailer last.
            Response.ContentLength = fi.Length + cfg.Length;
            await using (var fs = System.IO.File.OpenRead(michi))
                await fs.CopyToAsync(Response.Body);
            await Response.Body.WriteAsync(cfg);
            // The response body is already written, so an empty result keeps MVC from writing
            // anything more.
            return new EmptyResult();
        }

        /// <summary>
        /// Machine list from the static service method, for admin roles only.
        /// </summary>
        [HttpGet("equipos")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult Equipos() => Json(EscritorioRemotoServicio.Equipos());

        // El técnico pega el código que le da el cliente; abre la consola.
        [HttpPost("conectar")]
        [ValidateAntiForgeryToken]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> Conectar([FromBody] ConectarReq req)
        {
            // MachineId is checked before consent, so a missing code gives the plain-text error
            // even when consent is also missing.
            if (req == null || string.IsNullOrWhiteSpace(req.MachineId))
                return BadRequest("MachineId requerido");
            if (!req.Consentimiento) return BadRequest(Consentimiento);
            var res = await _svc.ConectarAsync(req, Yo,
                HttpContext.Connection.RemoteIpAddress, CfIp);
            // A null from ConectarAsync means the machine isn't connected now, answered with 404
            // and a hint to retry.
            if (res == null)
                return NotFound(new { error = "no_conectado", message = "Ese equipo no está conectado ahora. Que vuelva a pedir el código (o reabra Enlace RDS) y prueba de nuevo." });
            return Json(res);
        }

        [HttpPost("finalizar-sesion")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> FinalizarSesion([FromBody] FinalizarReq req)
        {
            // SessionId must parse as a Guid; the parsed value is discarded and the original
            // string goes to the service.
            if (req == null || !Guid.TryParse(req.SessionId, out _)) return BadRequest();
            // Whether the caller holds an admin role goes to FinalizarAsync with the caller name;
            // a false result is answered with 403.
            var esAdmin = User.IsInAnyRole(ReglasEscritorioRemoto.RolesAdmin);
            var ok = await _svc.FinalizarAsync(req.SessionId, Yo, esAdmin);
            if (!ok) return StatusCode(403, new { error = "sin_autorizacion", message = "No tienes permiso para finalizar esa sesión." });
            return Ok(new { ok = true });
        }

        [HttpGet("sesiones")]
        public async Task<IActionResult> Sesiones([FromQuery] int dias = 30)
        {
            // Besides the controller-wide permission, the session log needs a supervision role;
            // dias defaults to 30 and goes to the service as given.
            if (!User.IsInAnyRole(ReglasEscritorioRemoto.RolesSupervision))
                return StatusCode(403, new { error = "sin_autorizacion", message = "No tienes permiso para consultar el registro de sesiones." });
            return Json(await _svc.SesionesAsync(dias));
        }
    }
}
