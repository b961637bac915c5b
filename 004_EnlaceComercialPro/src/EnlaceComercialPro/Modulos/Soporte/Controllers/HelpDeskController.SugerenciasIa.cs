/*
 * Adds ticket endpoints for an AI-suggested reply, knowledge base suggestions, merging duplicates,
 * team collaboration data and recent tickets. It also holds PuedeVerTicketAsync, the per-ticket
 * access check that other actions in the controller call. The reply and merge actions run that
 * check before calling _ia or _extras, and merge checks both the source and the destination. The
 * remaining actions read through _extras, _catAdmin, the IKbService or a raw connection from
 * _crmDb, and they answer with ok true.
 */
using System;
using System.Security.Cryptography;
using System.Text.Json;
using System.Threading.Tasks;
using System.Security.Claims;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Hosting;
using Google.Apis.Calendar.v3.Data;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Kb;
using Microsoft.AspNetCore.Antiforgery;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Dapper;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    /// <summary>
    /// Controlador de Solicitudes, Soporte HelpDesk.
    /// </summary>
    public partial class HelpDeskController : Controller
    {
        /// <summary>AJAX: sugiere una respuesta con IA para un ticket.</summary>
        [HttpPost("SugerirRespuestaIa")]
        public async Task<IActionResult> SugerirRespuestaIa(int id)
        {
            // Access is checked before any AI call. A denied user gets Forbid.
            if (!await PuedeVerTicketAsync(id)) return Forbid();
            try
            {
                var txt = await _ia.SugerirRespuestaAsync(id);
                // A null suggestion is reported as 404. Exceptions become a generic 500 with no
                // details.
                if (txt == null)
                    return NotFound(new { ok = false, error = "Ticket no encontrado" });
                return Json(new { ok = true, sugerencia = txt });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "No se pudo generar la sugerencia" });
            }
        }

        // ==================================================================
        // Merge de duplicados
        // ==================================================================

        /// <summary>Artículos de KB sugeridos para responder un ticket.</summary>
        [HttpGet("KbSugerenciasParaTicket")]
        public async Task<IActionResult> KbSugerenciasParaTicket(int id, [FromServices] IKbService kb)
        {
            // The connection is disposed in the finally block right after the query, before the KB
            // search runs.
            var rawConn = _crmDb.OpenConnection();
            string asunto;
            try
            {
                // The Descripcion column is read into asunto. When no row matches, a null text is
                // passed to the KB search.
                asunto = await rawConn.QueryFirstOrDefaultAsync<string>(
                    "SELECT Descripcion FROM Tickets WHERE IdTicket=@id", new { id });
            }
            finally { rawConn?.Dispose(); }
            var articulos = await kb.BuscarSugeridosAsync(asunto, 5);
            return Json(new { ok = true, articulos });
        }

        /// <summary>Helpdesk: merge duplicado.</summary>
        [HttpPost("MergeTicket")]
        public async Task<IActionResult> MergeTicket(int id, [FromBody] MergeTicketReq req)
        {
            // The destination must be positive and different from the source, so id 10 with
            // IdTicketDestino 10 is rejected.
            if (req == null || req.IdTicketDestino <= 0 || req.IdTicketDestino == id)
                return BadRequest(new { ok = false, error = "Ticket origen inválido" });
            if (!await PuedeVerTicketAsync(id)) return Forbid();
            if (!await PuedeVerTicketAsync(req.IdTicketDestino)) return Forbid();
            try
            {
                // An InvalidOperationException from the merge becomes a 400 with its message. Any
                // other exception becomes a 500.
                await _extras.MergeAsync(id, req, Usuario());
                return Json(new { ok = true, destino = req.IdTicketDestino });
            }
            catch (InvalidOperationException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
            catch (Exception) { return StatusCode(500, new { ok = false, error = "No se pudo fusionar" }); }
        }

        // ==================================================================
        // Colaboración / vecindad
        // ==================================================================

        /// <summary>Helpdesk: colaboración catálogo.</summary>
        [HttpGet("ColaboracionCatalogo")]
        public async Task<IActionResult> ColaboracionCatalogo(int idEquipo)
        {
            // ids holds the team's members, and agentes is the full agent list, so the client can
            // mark which agents belong to the team.
            var miembros = await _catAdmin.MiembrosEquipoAsync(idEquipo);
            var agentes = await _extras.ListarAgentesAsync();
            return Json(new { ok = true, ids = miembros, agentes });
        }

        // ==================================================================
        // Tickets recientes (banco para tamizar/mergear)
        // ==================================================================

        /// <summary>Helpdesk: recientes.</summary>
        [HttpGet("Recientes")]
        public async Task<IActionResult> Recientes(int top)
        {
            // top is passed on unchecked. When it is absent from the query, it binds as 0.
            var rows = await _extras.RecientesAsync(top);
            return Json(new { ok = true, rows });
        }

        /// <summary>
        /// Admins pass at once. Anyone else needs a known owner record whose PermisoOrigen or
        /// PermisoTipo equals their user id, compared without regard to case. A ticket with no
        /// owner record is denied.
        /// </summary>
        private async Task<bool> PuedeVerTicketAsync(int idTicket)
        {
            if (User.IsInRole("Admin")) return true;
            var dueno = await _repo.DuenoDeAsync(idTicket);
            if (dueno == null) return false;
            var sid = User.Id();
            return string.Equals(dueno.Value.PermisoOrigen, sid, StringComparison.OrdinalIgnoreCase) ||
                   string.Equals(dueno.Value.PermisoTipo, sid, StringComparison.OrdinalIgnoreCase);
        }
    }
}
