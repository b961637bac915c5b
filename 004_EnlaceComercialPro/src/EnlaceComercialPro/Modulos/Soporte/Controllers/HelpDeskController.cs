/*
 * Exposes the help desk's JSON endpoints: ticket state changes and CSAT invitations, agent and KPI
 * reports, team and skill assignment, time tracking, attachments, ticket links and prospect
 * search. Almost every action hands its input to an injected service field and returns that
 * service's result. Mutations usually come back as 200 with an { exito, error } body, so a caller
 * must read exito to learn whether the service succeeded. Ticket-scoped CSAT and state actions,
 * and attachment downloads, first pass EsAutorOWriteAsync, while reports, agents and team
 * assignment use the Crm.HelpDeskWrite policy. Every POST and DELETE action here requires an
 * antiforgery token. When a state change sets Resuelto, compared case-insensitively, ApiEstado
 * also fires the optional CSAT trigger.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Encodings.Web;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Correo;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Integracion;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Catalogo;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tickets;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Vinculos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using System.Security.Claims;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.Data.SqlClient;
using SqlConnection = Microsoft.Data.SqlClient.SqlConnection;
using SqlCommand = Microsoft.Data.SqlClient.SqlCommand;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    public partial class HelpDeskController : Controller
    {
        // ───────────────────────────────────────────
        //  API — DML y reabrir requieren autor o write
        // ───────────────────────────────────────────

        /// <summary>Cambiar estado de un ticket por Id. Espera CambioEstadoRequest en el body.</summary>
        [HttpPost("api/ticket/{id:int}/estado")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiEstado(
            int id,
            [FromBody] CambioEstadoRequest req,
            [FromServices] EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat.ICsatTriggerService? csatTrigger = null) { if (!await EsAutorOWriteAsync(id)) return Forbid(); if (req == null) return BadRequest(new { error = "Body inválido." }); var a = await _tickets.CambiarEstadoAsync(id, req, User); var esResuelto = string.Equals(req.Estado, EstadosTicket.Resuelto, StringComparison.OrdinalIgnoreCase); if (!esResuelto) return Ok(new { exito = a.Exito,error = a.Error}); if (csatTrigger != null) await csatTrigger.DispararAsync(id,User.Identity?.Name ?? "Sistema"); return Ok(new { exito = a.Exito,error = a.Error }); }

        /// <summary>Re-invitar al cliente a evaluar su ticket (token nuevo).</summary>
        [HttpPost("api/ticket/{id:int}/csat/invitar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiCsatInvitar(int id) {if (!await EsAutorOWriteAsync(id)) return Forbid(); var r = await _reencuestas.InvitarManualAsync(id); return Ok(new { exito = r.Exito, error = r.Error,tipo = r.TipoInvitacion }); }

        /// <summary>Estado CSAT del ticket (límites, invitaciones, última voz).</summary>
        [HttpGet("api/ticket/{id:int}/csat")]
        public async Task<IActionResult> ApiCsatEstado(int id) {if (!await EsAutorOWriteAsync(id)) return Forbid(); var e = await _reencuestas.ObtenerEstadoAsync(id); return Ok(e); }

        /// <summary>Reenviar el último token no vigente (sin consumir cuota).</summary>
        [HttpPost("api/ticket/{id:int}/csat/reenviar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiCsatReenviar(
            int id,
            [FromServices] EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat.ICsatTriggerService csatTrigger) {if (!await EsAutorOWriteAsync(id)) return Forbid(); var r = await csatTrigger.ReenviarUltimoAsync(id); return Ok(new { exito = r.Exito, error = r.Error }); }

        /// <summary>El cliente autenticado acepta la solución de su ticket (Resuelto → Cerrado).</summary>
        [HttpPost("api/ticket/{id:int}/confirmar-aceptacion")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiConfirmarAceptacion(int id) { if (!await EsAutorOWriteAsync(id)) return Forbid(); var a = await _tickets.ConfirmarAceptacionAsync(id, User); return Ok(new { exito = a.Exito, error = a.Error }); }

        // ───────────────────────────────────────────
        //  API - RECIENTES
        // ───────────────────────────────────────────

        /// <summary>Retorna los N tickets más recientes.</summary>
        [HttpGet("api/recientes")]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> Recientes([FromQuery] int top = 8)    { var r = await _tickets.ListarRecientesAsync(User, top); return Json(r); }

        // ───────────────────────────────────────────
        //  API - REPORTE
        // ───────────────────────────────────────────

        /// <summary>Reporte de cumplimiento y tiempo de resolución por agente en el rango [desde, hasta].</summary>
        [HttpGet("api/reportes/tiempo-agente")]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> ReporteTiempoAgente([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta) {
            // Rows come back one per agent for the optional range, and null bounds are passed
            // through unchanged to the report service.
            var rows = await _reportes.TiempoPorAgenteAsync(desde, hasta);
            // The three totals are plain sums over all agent rows, so an empty result gives 0 for
            // each.
            var totalCreados    = rows.Sum(r => r.Creados);
            var totalResueltos  = rows.Sum(r => r.Resueltos);
            var totalCerrados   = rows.Sum(r => r.Cerrados);
            // Only agents with a value count toward the averages below, so an agent with no
            // measured tickets does not pull the mean toward zero.
            var cumplLista      = rows.Where(r => r.PctCumplimiento.HasValue).ToList();
            var resLista        = rows.Where(r => r.HorasResolucionPromedio.HasValue).ToList();
            // The overall percentages are unweighted means of the per-agent figures, rounded to
            // one decimal with ties to even. For example, agents at 80 and 90 plus one with no
            // value give (80+90)/2 = 85.0 whatever their ticket counts, and they are null when no
            // agent has a value. Null range bounds are returned as null rather than a formatted
            // date.
            return Ok(new {
                desde            = desde?.ToString("yyyy-MM-dd"),
                hasta            = hasta?.ToString("yyyy-MM-dd"),
                totalCreados,
                totalResueltos,
                totalCerrados,
                pctCumplimiento  = cumplLista.Count == 0 ? (decimal?)null
                    : Math.Round(cumplLista.Sum(r => r.PctCumplimiento!.Value) / cumplLista.Count, 1),
                horasResolucion  = resLista.Count == 0 ? (decimal?)null
                    : Math.Round(resLista.Sum(r => r.HorasResolucionPromedio!.Value) / resLista.Count, 1),
                agentes          = rows.Select(r => new {
                    usuario = r.Usuario,
                    creados = r.Creados,
                    resueltos = r.Resueltos,
                    cerrados  = r.Cerrados,
                    pctCumplimiento   = r.PctCumplimiento,
                    horasResolucion   = r.HorasResolucionPromedio,
                }),
            });
        }

        // ───────────────────────────────────────────
        //  API - AGENTES
        // ───────────────────────────────────────────

        /// <summary>Lista agentes de HelpDesk (department IT). Endpoint para combo de Asignar/Reasignar.
        /// No incluye clientes ni administradores que no son del área.</summary>
        [HttpGet("api/agentes")]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> Agentes()  { var a = await _tickets.ListarAgentesAsync(); return Json(a); }

        // ───────────────────────────────────────────
        //  API - EQUIPOS + ASIGNACIÓN A EQUIPO
        // ───────────────────────────────────────────

        /// <summary>Lista equipos con conteo de miembros y tickets abiertos. Endpoint del modal de Equipos.</summary>
        [HttpGet("api/equipos")]
        public async Task<IActionResult> Equipos()              { var r = await _avanzados.ListarEquiposAsync(); return Json(r); }

        /// <summary>Lista filtradas para el combo de los selects de skills (filtro client-side).</summary>
        [HttpGet("api/skills")]
        public async Task<IActionResult> Skills()               { var r = await _avanzados.ListarFiltrasAsync(); return Json(r); }

        /// <summary>Asigna equipo y/o skill a un ticket (acción agregada; solo agentes write).</summary>
        [HttpPost("api/ticket/{id:int}/equipo")]
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> AsignarEquipo(int id, [FromBody] AsignarEquipoReq req) {
            // A missing or unparseable JSON body binds as null, and that case is rejected here
            // before the service is called.
            if (req == null) return BadRequest(new { error = "Body inválido." });
            // Team, required skill and the Cerrar flag are passed unchanged. The service receives
            // the HttpContext from _http along with the current user.
            var r = await _avanzados.AsignarEquipoYSkillAsync(
                id,
                req.IdEquipo,
                req.IdSkillRequerida,
                req.Cerrar,
                User,
                _http.HttpContext);
            // Failures the service reports still return 200. The client must read exito.
            return Ok(new { exito = r.Exito, error = r.Error });
        }
        /// <summary>
        /// Request body holding a list of integer user ids.
        /// </summary>
        public class MiembrosEquipoReq { public List<int> Usuarios { get; set; } }
        // ───────────────────────────────────────────
        //  API - REPORTES OPERATIVOS
        // ───────────────────────────────────────────

        /// <summary>Métricas operativas FRT/TRT/% backlog + breakdown por equipo/skill.</summary>
        [HttpGet("api/reportes/kpis")]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> ApiKpisOperativos([FromQuery] int dias = 30) {
            // Default 30 días. Cap 365.
            if (dias <= 0)   dias = 30;
            // Values above a year are clamped, so dias=500 is queried as 365.
            if (dias > 365)  dias = 365;
            var k = await _kpis.ObtenerAsync(dias);
            // A null result from the KPI service is the only path that yields a 500. Otherwise the
            // KPI object is serialized as returned.
            if (k == null) return StatusCode(500, new { error = "No se pudieron calcular los KPIs." });
            return Json(k);
        }

        // ───────────────────────────────────────────
        //  SOLICITUD DE CIERRE
        // ───────────────────────────────────────────

        public class SolicitudCierreRequest {
            /// <summary>
            /// Kind of closure being requested, kept as free text.
            /// </summary>
            public string Tipo { get; set; }
            /// <summary>
            /// Free-text reason that accompanies the closure request.
            /// </summary>
            public string Justificacion { get; set; }
        }
        /// <summary>
        /// Body carrying a single integer level.
        /// </summary>
        public class CambioNivelReq { public int Nivel { get; set; } }
        /// <summary>
        /// Body carrying the assignee as a string.
        /// </summary>
        public class AsignarReq     { public string AsignadoA { get; set; } }
        /// <summary>
        /// Body carrying a single on/off flag.
        /// </summary>
        public class AvisosInternosReq { public bool Activo { get; set; } }

        // ───────────────────────────────────────────
        //  VINCULACIÓN PROSPECTO ↔ HELPDESK
        // ───────────────────────────────────────────

        public class CotizarTicketsReq      { public List<int> IdTickets { get; set; } }
        /// <summary>
        /// Body pairing one quote id with the ticket ids to link to it.
        /// </summary>
        public class VincularCotizacionReq  { public int IdCotizacion { get; set; } public List<int> IdTickets { get; set; } }
        /// <summary>Si el ticket no trae asignado, lo pasa por el ruteo automático.</summary>
        private async Task RutearSiNoAsignadoAsync(int idTicket, string? asignadoA) {    if (string.IsNullOrWhiteSpace(asignadoA)) {await _ruteo.PreAsignarTicketAsync(idTicket); return; }
        }

        // ───────────────────────────────────────────
        //  TIEMPO TRABAJADO MANUAL
        // ───────────────────────────────────────────

        [HttpGet("api/tiempo/tipos")]
        public async Task<IActionResult> ApiTiempoTipos() { var tipos = await _tiempo.ListarTiposAsync(); return Ok(tipos); }
        /// <summary>
        /// Flattens the service result into lines, total minutes, whether a timer is running and
        /// the estimated time.
        /// </summary>
        [HttpGet("api/ticket/{id:int}/tiempo")]
        public async Task<IActionResult> ApiTiempoListar(int id) { var l = await _tiempo.ListarAsync(id); return Ok(new { lineas = l.Items, totalMinutos = l.TotalMinutos, cronometroActivo = l.CronometroActivo, tiempoEstimado = l.TiempoEstimado }); }
        /// <summary>
        /// A missing body is replaced by a default request, so a timer can be started with an empty
        /// POST. Manual entries, by contrast, require a body.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/tiempo/iniciar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiTiempoIniciar(int id, [FromBody] IniciarCronometroRequest req) { if (req == null) req = new IniciarCronometroRequest(); var r = await _tiempo.IniciarCronometroAsync(id, req, User, HttpContext); return Ok(new { exito = r.Exito, error = r.Error, idTicket = r.IdTicket }); }
        /// <summary>
        /// Stopping needs only the ticket id and the current user, so no body is read.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/tiempo/detener")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiTiempoDetener(int id) { var r = await _tiempo.DetenerCronometroAsync(id, User); return Ok(new { exito = r.Exito, error = r.Error, idTicket = r.IdTicket }); }
        /// <summary>
        /// A manual entry has no defaults, so a null body is rejected with 400.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/tiempo/manual")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiTiempoManual(int id, [FromBody] TiempoManualRequest req) { if (req == null) return BadRequest(new { error = "Body inválido." }); var r = await _tiempo.RegistrarManualAsync(id, req, User, HttpContext); return Ok(new { exito = r.Exito, error = r.Error, idTicket = r.IdTicket }); }

        /// <summary>
        /// Returns the service's attachment list as-is.
        /// </summary>
        [HttpGet("api/ticket/{id:int}/adjuntos")]
        public async Task<IActionResult> ApiAdjuntosListar(int id) { var l = await _adj.ListarAsync(id); return Ok(l); }
        /// <summary>
        /// The size limit caps the whole request body at 30,000,000 bytes, multipart framing
        /// included, so the file itself must be somewhat smaller.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/adjuntos")]
        [ValidateAntiForgeryToken]
        [RequestSizeLimit(30_000_000)]
        public async Task<IActionResult> ApiAdjuntosSubir(int id, [FromForm] IFormFile archivo) {    if (archivo == null) return BadRequest(new { error = "Falta el archivo." });
                      // The upload, the current user and the accessor's HttpContext go to the
                      // attachment service, which decides acceptance. Its outcome is returned as {
                      // exito, error }.
                      var r = await _adj.SubirAsync(id, archivo, User, _http.HttpContext);
                      return Ok(new { exito = r.Exito, error = r.Error });
        }

        /// <summary>
        /// The attachment's metadata is looked up first, so an unknown id gives 404 before any
        /// permission check. The caller must then pass both the author-or-write check and
        /// PuedeVerTicketAsync. The file is served from disk with its stored content type, and its
        /// original name is used as the download name.
        /// </summary>
        [HttpGet("adjuntos/{idAdjunto:int}/descargar")]
        public async Task<IActionResult> AdjuntoDescargar(int idAdjunto) { var meta = await _adj.ObtenerParaDescargaAsync(idAdjunto); if (meta == null) return NotFound(); if (!await EsAutorOWriteAsync(meta.Value.Adj.IdTicket) || !await PuedeVerTicketAsync(meta.Value.Adj.IdTicket)) return Forbid(); return PhysicalFile(meta.Value.FullPath, meta.Value.Adj.ContentType, meta.Value.Adj.NombreOriginal); }
        /// <summary>
        /// Reads the ticket's requester and that user's area and position. A ticket with no row, or
        /// any exception, yields false. Otherwise the ticket is visible unless
        /// HelpDeskOwnershipFilter classifies the requester as external from that position and
        /// area. The LEFT JOIN keeps tickets whose requester has no user row, and those reach the
        /// filter with null area and position.
        /// </summary>
        private async Task<bool> PuedeVerTicketAsync(int idTicket) { try { using var cn = new SqlConnection(_connHd); await cn.OpenAsync(); var sql = @"SELECT t.SolicitanteUsuario, d.SoloInternos, u.area, u.Puesto FROM dbo.Tickets t INNER JOIN dbo.CatDepartamentos d ON d.IdDepartamento=t.IdDepartamento LEFT JOIN dbo.Usuarios u ON u.Usuario=t.SolicitanteUsuario WHERE t.IdTicket=@Id"; using var cmd = new Microsoft.Data.SqlClient.SqlCommand(sql, cn); cmd.Parameters.AddWithValue("@Id", idTicket); using var rd = await cmd.ExecuteReaderAsync(); if (!await rd.ReadAsync()) return false; var area = rd.IsDBNull(2) ? null : rd.GetString(2); var puesto = rd.IsDBNull(3) ? null : rd.GetString(3); return !new HelpDeskOwnershipFilter(_http, _cfg).EsSolicitanteExternoSql(puesto, area); } catch { return false; } }
        /// <summary>
        /// Non-positive ids are rejected before the link service is queried.
        /// </summary>
        [HttpGet("api/ticket/{id:int}/vinculos")]
        public async Task<IActionResult> ApiVinculosListar(int id)                           { if (id <= 0) return BadRequest(new { error = "Id inválido." }); var v = await _vinculos.ListarAsync(id); return Ok(v); }
        /// <summary>
        /// The id is validated before the body, so a bad id with a null body reports the id error.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/vinculos")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiVincular(int id, [FromBody] CrearVinculoRequest req) { if (id <= 0) return BadRequest(new { error = "Id inválido." }); if (req == null) return BadRequest(new { error = "Body inválido." }); var r = await _vinculos.CrearAsync(id, req, User); return Ok(new { exito = r.Exito, error = r.Error }); }
        /// <summary>
        /// Deletion is keyed by the link's own id rather than the ticket's. The id is not
        /// range-checked here, and the service's outcome is returned in the body.
        /// </summary>
        [HttpDelete("api/vinculos/{idVinculo:int}")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ApiVinculoEliminar(int idVinculo)                   { var r = await _vinculos.EliminarAsync(idVinculo, User); return Ok(new { exito = r.Exito, error = r.Error }); }

        /// <summary>
        /// The search text is optional. The limit defaults to 25 and is forwarded unchanged, so any
        /// bounding is left to the link service.
        /// </summary>
        [HttpGet("api/prospectos")]
        public async Task<IActionResult> ApiProspectos([FromQuery] string? q, [FromQuery] int limite = 25) { var r = await _vinculos.ListarProspectosAsync(q, limite); return Ok(r); }

    }

    
}
