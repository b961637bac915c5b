/*
 * Exposes JSON endpoints under Crm/Campanas and hands each request to the injected
 * ICampanasService. The service handles listing, fetching and saving campaigns, audience previews,
 * queued sending, delivery reports and the tax-data cache. Every action must pass the class-level
 * policy, module and permission checks. POST actions also need an antiforgery token, and sending
 * and cache refresh also need the Administrador role. Sending checks a configuration switch and,
 * if an SMTP service is registered, that a corporate account exists, before queuing the work and
 * answering 202.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Marketing.Servicios;

namespace EnlaceComercialPro.Modulos.Marketing.Controllers
{
    [Route("Crm/Campanas")]
    [Authorize(Policy = "Crm.ConfiguracionRead")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CrmConfiguracion.Campanas")]
    public class CampanasController : Controller
    {
        private readonly ICampanasService _svc;

        public CampanasController(ICampanasService svc)
        {
            _svc = svc;
        }

        /// <summary>
        /// Uses "sistema" when the request has no identity name; this value is recorded as the
        /// acting user on create and send.
        /// </summary>
        private string Usuario() => User.Identity?.Name ?? "sistema";

        [HttpGet("")]
        public IActionResult Index() => View("~/Modulos/Marketing/Views/Campanas/Index.cshtml");

        [HttpGet("api/list")]
        public async Task<IActionResult> Listar()
        {
            var lista = await _svc.ListarAsync();
            return Json(new { ok = true, rows = lista });
        }

        [HttpGet("api/{id:int}")]
        public async Task<IActionResult> Get(int id)
        {
            var c = await _svc.GetAsync(id);
            if (c == null) return NotFound(new { ok = false, error = "Campaña no encontrada." });
            return Json(new { ok = true, campana = c });
        }

        [HttpPost("api/{id:int}/conteo")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Conteo(int id)
        {
            var c = await _svc.GetAsync(id);
            if (c == null) return NotFound(new { ok = false, error = "Campaña no encontrada." });
            // A campaign with no stored filter is previewed with a default FiltroSegmento instead
            // of failing.
            var preview = await _svc.PrevisualizarAsync(c.Filtro ?? new FiltroSegmento());
            return Json(new { ok = true, preview });
        }

        [HttpPost("api/preview")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Preview([FromBody] FiltroSegmento filtro)
        {
            // A missing body binds to null and is replaced with a default filter, as in Conteo.
            var preview = await _svc.PrevisualizarAsync(filtro ?? new FiltroSegmento());
            return Json(new { ok = true, preview });
        }

        [HttpPost("api/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Guardar([FromBody] CampanaDto req)
        {
            if (req == null || string.IsNullOrWhiteSpace(req.Nombre))
                return BadRequest(new { ok = false, error = "Nombre es obligatorio." });
            if (string.IsNullOrWhiteSpace(req.Asunto))
                return BadRequest(new { ok = false, error = "Asunto es obligatorio." });

            // IdCampana above zero means update. Zero or negative creates a new campaign and
            // returns the id the service assigns. Only creation records the user name.
            if (req.IdCampana > 0)
            {
                await _svc.ActualizarAsync(req);
                return Json(new { ok = true, idCampana = req.IdCampana });
            }
            var id = await _svc.CrearAsync(req, Usuario());
            return Json(new { ok = true, idCampana = id });
        }

        [HttpPost("api/{id:int}/enviar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Enviar(int id)
        {
            if (!User.IsInRole("Administrador")) return Forbid();

            var cfgModo = HttpContext.RequestServices.GetService(typeof(Microsoft.Extensions.Configuration.IConfiguration)) as Microsoft.Extensions.Configuration.IConfiguration;
            // A missing key or a missing configuration service falls back to "true", so direct
            // sending stays on unless the setting holds another value. The comparison ignores
            // case: "TRUE" enables, "false" or "no" disables.
            bool autoAprobar = (cfgModo?["Campanas:AutoAprobarDesdeLaUI"] ?? "true").Equals("true", StringComparison.OrdinalIgnoreCase);
            if (!autoAprobar)
            {
                return BadRequest(new {
                    ok = false,
                    error = "El envío directo está deshabilitado. Usa el flujo Generar → Enviar a aprobación → Aprobar."
                });
            }

            var smtpEnv = HttpContext.RequestServices.GetService(typeof(EnlaceComercialPro.Services.SmtpEmailService)) as EnlaceComercialPro.Services.SmtpEmailService;
            // If SmtpEmailService is not registered, the account check is skipped and sending goes
            // ahead. A corporate account is one that is active and has a null UsuarioId.
            if (smtpEnv != null)
            {
                var accts = await smtpEnv.GetAccountsAsync();
                if (!accts.Any(a => a.IsActive && a.UsuarioId == null))
                    return BadRequest(new { ok = false, error = "No hay cuenta SMTP corporativa (activa sin buzón personal). Configure una en Configuración → SMTP." });
            }
            var result = await _svc.EnviarAsync(id, Usuario());
            if (!result.Ok) return BadRequest(new { ok = false, error = result.Error });
            // 202 means the send was only queued; progress is read later through the reporte
            // endpoint.
            return StatusCode(202, new { ok = true, encolada = true, mensaje = "La campaña se está enviando en background. Puedes consultar el avance en el reporte." });
        }

        [HttpGet("api/{id:int}/reporte")]
        public async Task<IActionResult> Reporte(int id)
        {
            var r = await _svc.ReporteAsync(id);
            // Unlike Get, this has no not-found branch; whatever the service returns is wrapped
            // with ok true.
            return Json(new { ok = true, reporte = r });
        }

        [HttpGet("api/cache-fiscal")]
        public async Task<IActionResult> CacheFiscal()
        {
            var info = await _svc.CacheFiscalInfoAsync();
            return Json(new { ok = true, info });
        }

        [HttpPost("api/cache-fiscal/actualizar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ActualizarCacheFiscal()
        {
            if (!User.IsInRole("Administrador")) return Forbid();
            var resumen = await _svc.ActualizarCacheFiscalAsync();
            // ok comes only from the summary's Error being null. A failed refresh still answers
            // HTTP 200 with the summary in info.
            return Json(new { ok = resumen.Error == null, info = resumen });
        }
    }
}
