/*
 * Serves an admin panel view and JSON endpoints that read, install, uninstall, restart and
 * configure a host service through AccesoRemotoServicio. Every action first asks the service
 * whether the caller's remote IP is authorized. Unauthorized callers get a separate view from
 * Index and a forbid result from the endpoints. Service operations return a ResultadoAccesoRemoto
 * whose status and body become the HTTP response. Unexpected exceptions during install, uninstall
 * and restart are logged and turned into a generic 500. POST actions also demand an antiforgery
 * token, so a client must hold a valid token before calling them.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    // El panel y sus operaciones son exclusivos de administradores y solo se sirven a una
    // IP autorizada; sin [RequireModuleAccess].
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [ApiController]
    public class AccesoRemotoController : Controller
    {
        /// <summary>
        /// All decisions about IP authorization, status, installation and domains are delegated to
        /// this service; the controller only maps its answers to HTTP responses.
        /// </summary>
        private readonly AccesoRemotoServicio _svc;
        /// <summary>
        /// Only used for its connection string, which the status and install calls receive.
        /// </summary>
        private readonly ICompanyContext _companyContext;

        public AccesoRemotoController(AccesoRemotoServicio svc, ICompanyContext companyContext)
        {
            _svc = svc;
            _companyContext = companyContext;
        }

        /// <summary>Verifica que la IP remota esté autorizada.</summary>
        private bool IsIpAuthorized() =>
            _svc.IpAutorizada(HttpContext.Connection.RemoteIpAddress?.ToString(), HttpContext.Request.Headers.ContainsKey);

        /// <summary>
        /// Uses the service-chosen status code verbatim, so a result with Estado 400 and a body
        /// object is sent as a 400 with that body serialized as JSON.
        /// </summary>
        private IActionResult Responder(ResultadoAccesoRemoto r) => StatusCode(r.Estado, r.Cuerpo);

        /// <summary>
        /// Logs the full exception but answers with a fixed message, so exception details never
        /// reach the client.
        /// </summary>
        private IActionResult ErrorInterno(Exception ex)
        {
            HttpContext.RegistrarError(ex, "AccesoRemotoController", "Error interno");
            return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, error = "Error interno" });
        }

        /// <summary>Panel si la IP está autorizada; si no, la vista de IP no autorizada.</summary>
        [HttpGet("/api/EnlaceComercialPro/acceso-remoto")]
        public IActionResult Index()
        {
            if (!IsIpAuthorized())
            {
                // The rejection page is rendered with content but with status 418, unlike the
                // panel, which keeps the default success status.
                Response.StatusCode = StatusCodes.Status418ImATeapot;
                return View("~/Modulos/Plataforma/Views/AccesoRemoto/IpNoAutorizada.cshtml");
            }
            return View("~/Modulos/Plataforma/Views/AccesoRemoto/Index.cshtml");
        }

        /// <summary>Estado del servicio y de su configuración. Solo para IPs autorizadas.</summary>
        [HttpGet("/api/EnlaceComercialPro/acceso-remoto/estado")]
        public IActionResult EstadoTunnel()
        {
            // Forbid answers through the authentication scheme as forbidden instead of rendering
            // the rejection view that Index uses.
            if (!IsIpAuthorized()) return Forbid();
            try
            {
                // Passes the X-Forwarded-Host header (null when absent, via FirstOrDefault)
                // alongside the request host, so the service receives both the proxied and the
                // direct host.
                return Ok(_svc.Estado(_companyContext.ConnectionString, Request.Headers["X-Forwarded-Host"].FirstOrDefault(), Request.Host.ToString()));
            }
            catch (Exception ex)
            {
                HttpContext.RegistrarError(ex, "AccesoRemotoController", "Error al leer estado del tunnel");
                // A failure still answers 200 with the same shape as an uninstalled, stopped
                // service plus an error field, so the panel receives a state object instead of a
                // 500.
                return Ok(new { instalado = false, corriendo = false, version = "", url = "", error = "No se pudo leer el estado del tunnel" });
            }
        }

        /// <summary>Instala el servicio con el token suministrado. Solo para IPs autorizadas.</summary>
        [HttpPost("/api/EnlaceComercialPro/acceso-remoto/instalar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> InstalarTunnel([FromBody] CloudflareTokenRequest req)
        {
            if (!IsIpAuthorized()) return Forbid();
            // The install call is awaited inside the try, so both synchronous and asynchronous
            // failures reach ErrorInterno.
            try { return Responder(await _svc.InstalarAsync(req, _companyContext.ConnectionString)); }
            catch (Exception ex) { return ErrorInterno(ex); }
        }

        /// <summary>
        /// Desinstala el servicio en la máquina host. Solo para IPs autorizadas.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/acceso-remoto/desinstalar")]
        [ValidateAntiForgeryToken]
        public IActionResult DesinstalarTunnel()
        {
            if (!IsIpAuthorized()) return Forbid();
            try { return Responder(_svc.Desinstalar()); }
            catch (Exception ex) { return ErrorInterno(ex); }
        }

        /// <summary>
        /// Reinicia el servicio en la máquina host. Solo para IPs autorizadas.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/acceso-remoto/reiniciar")]
        [ValidateAntiForgeryToken]
        public IActionResult ReiniciarTunnel()
        {
            if (!IsIpAuthorized()) return Forbid();
            try { return Responder(_svc.Reiniciar()); }
            catch (Exception ex) { return ErrorInterno(ex); }
        }

        /// <summary>Listado de dominios públicos que apuntan a este origen. Solo para IPs autorizadas.</summary>
        [HttpGet("/api/EnlaceComercialPro/acceso-remoto/dominios")]
        public IActionResult GetDominios()
        {
            if (!IsIpAuthorized()) return Forbid();
            // This action and GuardarDominios have no try block, so service exceptions here go to
            // the framework's own handling rather than ErrorInterno.
            return Ok(_svc.Dominios());
        }

        /// <summary>Guarda el listado global de dominios. Solo para IPs autorizadas.</summary>
        [HttpPost("/api/EnlaceComercialPro/acceso-remoto/dominios")]
        [ValidateAntiForgeryToken]
        public IActionResult GuardarDominios([FromBody] DominiosRequest req)
        {
            if (!IsIpAuthorized()) return Forbid();
            // The user name may be null and is passed as-is with the request; the service result
            // alone decides the status code.
            return Responder(_svc.GuardarDominios(req, User?.Identity?.Name));
        }
    }
}
