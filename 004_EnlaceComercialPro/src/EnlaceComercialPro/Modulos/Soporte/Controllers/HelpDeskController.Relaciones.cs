/*
 * Adds help desk endpoints for per-agent time reports, skill-based auto-assignment, splitting
 * tickets, merge suggestions, similar-ticket search, a consolidated timeline, and links to CRM
 * prospects and quotes. Most actions pass query or body values straight to _extras, _repo or
 * _lorlerel and wrap the result in an object with ok true. AutoAsignarPorSkillAsync is not routed.
 * It reads a skill id from CRM configuration and assigns the unassigned ticket to the member the
 * service picks. VincularCotizacion uses the controller's PuedeVerTicketAsync to check access to
 * each ticket.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    public partial class HelpDeskController : Controller
    {
        // Reporte de tiempos por agente en el rango indicado.
        [HttpGet("api/tiempo-agente")]
        public async Task<IActionResult> ReporteTiempoAgente(DateTime? desde, DateTime? hasta)
        {
            // Without dates, the window runs from 30 days before now to one day after now. Both
            // defaults are computed in UTC.
            var d = desde ?? DateTime.UtcNow.AddDays(-30);
            var h = hasta ?? DateTime.UtcNow.AddDays(1);
            // ToUniversalTime converts bound values of Local or Unspecified kind as if they were
            // local time. The response echoes d and h before that conversion.
            var rows = await _extras.ReporteTiempoAgenteAsync(d.ToUniversalTime(), h.ToUniversalTime());
            return Json(new { ok = true, rows, desde = d, hasta = h });
        }

        // Auto-asigna un ticket sin asignar al miembro con menos carga de la skill configurada.
        [NonAction]
        public async Task AutoAsignarPorSkillAsync(int idTicket, string? asignadoA)
        {
            // A ticket that already has an assignee is left untouched.
            if (!string.IsNullOrWhiteSpace(asignadoA)) return;
            try
            {
                // The config service is resolved per request. Without an HttpContext or a
                // registered service, the method simply returns.
                var cfgSvc = HttpContext?.RequestServices?.GetService<ICrmConfigService>();
                if (cfgSvc == null) return;
                var cfg = await cfgSvc.GetAsync(CrmConfigClaves.HdAutoasignarSkill);
                // A setting that is not a positive integer, such as "abc" or "0", turns
                // auto-assignment off.
                if (!int.TryParse(cfg, out var idSkill) || idSkill <= 0) return;
                var elegido = await _extras.ElegirMiembroMenosCargadoAsync(idSkill, idTicket);
                // A blank result means no candidate was chosen. The assignment records
                // "auto(skill)" as its author.
                if (!string.IsNullOrWhiteSpace(elegido))
                    await _repo.AsignarAsync(idTicket, elegido, "auto(skill)");
            }
            catch { /* best-effort: sin regla o sin candidato, no bloquea */ }
        }

        [HttpGet("api/skills")]
        public async Task<IActionResult> Skills() => Json(new { ok = true, rows = await _extras.ListarSkillsAsync() });

        [HttpPost("api/{id:int}/split")]
        public async Task<IActionResult> Split(int id, [FromBody] SplitTicketReq req)
        {
            // A null body or a blank title is rejected before the service is called.
            if (string.IsNullOrWhiteSpace(req?.TituloNuevo)) return BadRequest(new { ok = false, error = "Indica el título del nuevo ticket." });
            // An ArgumentException from the split becomes a 400 with its message. Other exceptions
            // propagate.
            try { var n = await _extras.SplitAsync(id, req, Usuario()); return Json(new { ok = true, idTicketNuevo = n }); }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
        }
        // Sugerencias de fusión de tickets duplicados, agrupadas. Sólo lectura.
        [HttpGet("api/merge/sugerencias")]
        public async Task<IActionResult> SugerenciasMerge(int? año, int? mes, int? idProspecto, int minTickets = 2, int minScore = 0)
        {
            // The year defaults to the current UTC year. mes and idProspecto are passed as null
            // when absent, and minTickets defaults to 2.
            var año2 = año ?? DateTime.UtcNow.Year;
            var g = await _extras.SugerenciasMergeAsync(año2, mes, idProspecto, minTickets, minScore);
            return Json(new { ok = true, grupos = g });
        }
        /// <summary>
        /// Admins pass null as the last argument, while everyone else passes their own user. That
        /// lets the service narrow the results for non-admins.
        /// </summary>
        [HttpGet("api/similares")]
        public async Task<IActionResult> Similares(int? idTicket, int? idProspecto, string titulo, int limit = 8)
            => Json(new { ok = true, rows = await _extras.SimilaresAsync(idTicket, idProspecto, titulo, limit, User.IsInRole("Admin") ? null : Usuario()) });

        // --- Timeline consolidado + vinculación CRM ---

        /// <summary>
        /// Eventos consolidados del timeline del ticket.
        /// </summary>
        [HttpGet("{id:int}/api/timeline-consolidado")]
        public async Task<IActionResult> TimelineConsolidado(int id)
        {
            var eventos = await _extras.TimelineConsolidadoAsync(id);
            return Json(new { ok = true, eventos });
        }

        /// <summary>
        /// Vincula el ticket como prospecto del CRM.
        /// </summary>
        [HttpPost("{id:int}/api/vincular-prospecto")]
        public async Task<IActionResult> VincularProspecto(int id)
        {
            try
            {
                // An ArgumentException becomes a 400 with its message. Any other failure returns a
                // generic 500 without details.
                var idPro = await _lorlerel.VincularComoProspectoAsync(id, Usuario());
                return Json(new { ok = true, idProspecto = idPro });
            }
            catch (ArgumentException argEx) { return BadRequest(new { ok = false, error = argEx.Message }); }
            catch (Exception) { return StatusCode(500, new { ok = false, error = "Error interno." }); }
        }

        // --- Relacionar cotización(es) a tickets (muchos a muchos) ---
        public class VincularCotizacionReq
        {
            public int IdCotizacion { get; set; }
            public List<int> IdTickets { get; set; }
        }

        /// <summary>
        /// Vincula una cotización CRM a uno o varios tickets (N:M). Fuera de Admin exige ser dueño
        /// de la cotización y poder ver cada ticket.
        /// </summary>
        [HttpPost("api/cotizacion-tickets")]
        public async Task<IActionResult> VincularCotizacion([FromServices] EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones.ICotizacionesRepository cotRepo, [FromBody] VincularCotizacionReq req)
        {
            // The request must name a positive quote id and at least one ticket.
            if (req == null || req.IdCotizacion <= 0 || req.IdTickets == null || req.IdTickets.Count == 0) return BadRequest(new { ok = false });
            // Admins skip both the owner check and the per-ticket checks.
            if (!User.IsInRole("Admin"))
            {
                // Cotización ajena = 403.
                if (!string.Equals(await cotRepo.DuenoDeAsync(req.IdCotizacion), Usuario(), StringComparison.OrdinalIgnoreCase))
                    return Forbid();
                // Ownership guard fino: revalida acceso por cada ticket.
                foreach (var t in req.IdTickets.Where(i => i > 0).Distinct())
                    if (!await PuedeVerTicketAsync(t)) return Forbid();
            }
            // The full IdTickets list is passed as received, together with the current user.
            await _repo.VincularCotizacionAsync(req.IdCotizacion, req.IdTickets, Usuario());
            return Json(new { ok = true });
        }
    }
}
