/*
 * Exposes the SLA working-hours calendar over HTTP: a page at the route root plus JSON endpoints
 * to read the schedule and holidays, save the schedule, add or remove a holiday, and preview a due
 * time. Every action hands its work to the injected ISlaCalendarioService, and the controller
 * itself only checks permissions and input. Write actions also need the save permission beyond the
 * class-level read policy, plus an antiforgery token.
 */
using System;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Soporte.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;

using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    [Route("Crm/SlaCalendario")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CrmConfiguracion.Sla")]
    [Authorize(Policy = "Crm.ConfiguracionRead")]
    public class SlaCalendarioController : Controller
    {
        private readonly ISlaCalendarioService _svc;
        public SlaCalendarioController(ISlaCalendarioService svc) { _svc = svc; }

        [HttpGet("")]
        public IActionResult Index() => View();

        /// <summary>
        /// Shared body for adding and removing a holiday, and removal reads only Fecha. Fecha is
        /// nullable so a missing date reaches the explicit 400 check instead of binding to
        /// default(DateTime).
        /// </summary>
        public class FestivoReq { public DateTime? Fecha { get; set; } public string? Nombre { get; set; } }

        [HttpGet("api/config")]
        public async Task<IActionResult> GetConfig()
        {
            // Two sequential service calls, merged into one response so the page loads schedule
            // and holidays together.
            var cfg = await _svc.GetConfigAsync();
            var festivos = await _svc.ListarFestivosAsync();
            return Json(new { ok = true, config = cfg, festivos });
        }

        [HttpPost("api/config"), ValidateAntiForgeryToken]
        public async Task<IActionResult> Guardar([FromBody] CalendarioSla? cfg)
        {
            // The permission check runs before body validation, so a caller without save rights
            // gets Forbid even when sending no body.
            if (!Permisos.Tiene(User, Permisos.CrmConfiguracionGuardar)) return Forbid();
            if (cfg == null) return BadRequest(new { ok = false, error = "Cuerpo requerido" });
            // The comparison is strict, so an empty window fails: start 540 with end 540 returns
            // 400.
            if (cfg.HoraFinMin <= cfg.HoraInicioMin) return BadRequest(new { ok = false, error = "La hora fin debe ser mayor que la de inicio." });
            await _svc.GuardarConfigAsync(cfg);
            return Json(new { ok = true });
        }

        [HttpPost("api/festivo"), ValidateAntiForgeryToken]
        public async Task<IActionResult> AgregarFestivo([FromBody] FestivoReq? req)
        {
            if (!Permisos.Tiene(User, Permisos.CrmConfiguracionGuardar)) return Forbid();
            if (req == null || req.Fecha == null) return BadRequest(new { ok = false, error = "Fecha requerida" });
            await _svc.AgregarFestivoAsync(req.Fecha.Value, req.Nombre);
            return Json(new { ok = true });
        }

        [HttpPost("api/festivo/quitar"), ValidateAntiForgeryToken]
        public async Task<IActionResult> QuitarFestivo([FromBody] FestivoReq? req)
        {
            if (!Permisos.Tiene(User, Permisos.CrmConfiguracionGuardar)) return Forbid();
            if (req == null || req.Fecha == null) return BadRequest(new { ok = false });
            await _svc.QuitarFestivoAsync(req.Fecha.Value);
            return Json(new { ok = true });
        }

        // Simulación: desde la hora actual (UTC) y un tiempo SLA en minutos, calcula el vencimiento.
        [HttpGet("api/simular")]
        public async Task<IActionResult> Simular([FromQuery] int minutos = 2880)
        {
            // Starts from the current UTC time. With the default 2880 minutes, the service
            // adds 2880 minutes, two days.
            var inicio = DateTime.UtcNow;
            var venc = await _svc.VencimientoAsync(inicio, minutos);
            return Json(new { ok = true, inicio, minutos, vencimiento = venc });
        }
    }
}
