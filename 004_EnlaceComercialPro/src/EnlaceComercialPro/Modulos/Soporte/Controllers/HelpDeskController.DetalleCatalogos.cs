/*
 * Serves the help desk's ticket detail page and a set of JSON endpoints over ticket catalogs,
 * ticket quotes and multi-ticket quoting. Ticket data comes from _repo and catalog data from
 * _catAdmin. Every JSON success reply wraps its payload in an object with ok set to true, and list
 * endpoints put their results under rows. The delete actions and CotizarTickets require the
 * HelpDeskWrite policy. CotizarTickets checks a selection in a fixed order: it cleans the ids,
 * loads the tickets the session user may quote, compares counts, then requires a single linked
 * prospect.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    public partial class HelpDeskController : Controller
    {

        // ===================== TICKETS =====================
        public async Task<IActionResult> DetalleTicket(int id, [FromServices] IPlantillaCorreoService plantillas)
        {
            ViewData["RouteId"] = id.ToString();

            ViewData["CurrentPage"] = "TicketDetalle";

            // ? para que el layout no lo considere CRM principal
            ViewBag.isCrmPrincipal = "false";

            // A missing ticket returns 404 before the template service is queried, so
            // EsCierreManualAsync only runs for tickets that exist.
            var d = await _repo.GetDetalleAsync(id);
            if (d == null) return NotFound();
            if (!await PuedeVerTicketAsync(id)) return Forbid();
            ViewBag.CierreEspeculativo = await plantillas.EsCierreManualAsync();
            return View(d);                          
        }

        [HttpGet("CategoriasJson")]
        public async Task<IActionResult> CategoriasJson(bool soloActivas = false)
        {
            // With the default soloActivas of false, the flag is passed through unchanged and
            // inactive categories are included.
            var data = await _catAdmin.ListarCategoriasAsync(soloActivas);
            return Json(new { ok = true, rows = data });
        }

        [HttpPost("EliminarCategoria")]
        [Authorize(Policy = EnlaceComercialPro.Modulos.Soporte.Constants.Policies.Crm.HelpDeskWrite)]
        public async Task<IActionResult> EliminarCategoria([FromForm] int idCategoria)
        {
            // The reply is always ok true once the await completes; if the service throws, the
            // exception propagates and no JSON body is written.
            await _catAdmin.EliminarCategoriaAsync(idCategoria);
            return Json(new { ok = true });
        }

        [HttpGet("EquiposJson")]
        public async Task<IActionResult> EquiposJson(bool soloActivos = false)
        {
            var data = await _catAdmin.ListarEquiposAsync(soloActivos);
            return Json(new { ok = true, rows = data });
        }

        [HttpPost("EliminarEquipo")]
        [Authorize(Policy = EnlaceComercialPro.Modulos.Soporte.Constants.Policies.Crm.HelpDeskWrite)]
        public async Task<IActionResult> EliminarEquipo([FromForm] int idEquipo)
        {
            await _catAdmin.EliminarEquipoAsync(idEquipo);
            return Json(new { ok = true });
        }

        [HttpGet("SkillsJson")]
        public async Task<IActionResult> SkillsJson(bool soloActivas = false)
        {
            var data = await _catAdmin.ListarSkillsAsync(soloActivas);
            return Json(new { ok = true, rows = data });
        }

        [HttpGet("TipoActividadesJson")]
        public async Task<IActionResult> TipoActividadesJson(bool soloActivas = false)
        {
            var data = await _catAdmin.ListarTiposActividadAsync(soloActivas);
            return Json(new { ok = true, rows = data });
        }

        [HttpGet("CotizacionesTicket")]
        public async Task<IActionResult> CotizacionesTicket(int id)
        {
            // The id is passed straight to the repository without range checks; an unknown id
            // yields whatever rows the repository returns.
            var data = await _repo.CotizacionesDeTicketAsync(id);
            return Json(new { ok = true, rows = data });
        }

/// <summary>
/// COTIZAR VARIOS TICKETS (mismo prospecto) ? una sola cotización humana
/// para todos los de la selección. Valida ownership de cada ticket y que
/// todos sean del mismo cliente. La respuesta trae la razón social
/// y el RFC para el aviso recordatorio ("¿seguro que es el cliente?").
/// </summary>
public class CotizarTicketsReq { public List<int>? IdTickets { get; set; } }

[HttpPost("CotizarTickets")]
[Authorize(Policy = EnlaceComercialPro.Modulos.Soporte.Constants.Policies.Crm.HelpDeskWrite)]
public async Task<IActionResult> CotizarTickets([FromBody] CotizarTicketsReq req)
{
    // A null body or null list becomes empty, non-positive ids are dropped and duplicates
    // collapse; for example [3, 0, 3, -1, 7] becomes [3, 7], while [0, -2] becomes empty and gets
    // a 400.
    var ids = (req?.IdTickets ?? new List<int>()).Where(i => i > 0).Distinct().ToList();
    if (ids.Count == 0)
        return BadRequest(new { ok = false, error = "Selecciona al menos un ticket." });

    // Validación atómica: o se puede cotizar toda la selección y pertenece
    // entera al mismo cliente, o no se hace nada.
    var tickets = await _repo.TicketsParaCotizarAsync(ids, User.RutSesion(), IsAdmin());
    // The repository receives the session identifier and admin flag; no rows at all gives 404, and
    // any requested id absent from the result gives 403 for the whole selection, e.g. ids [3, 7]
    // with only ticket 3 returned.
    if (tickets.Count == 0)
        return NotFound(new { ok = false, error = "No se encontró ninguno de esos tickets." });
    if (tickets.Count != ids.Count)
        return Forbid();

    var prospectos = tickets.Select(r => r.IdProspecto).Distinct().ToList();
    // Indexing [0] cannot fail because tickets is non-empty here; prospects {12, 12} pass, {12,
    // 15} fail, and {0} fails because a prospect id of zero or less counts as no linked client.
    if (prospectos.Count > 1 || prospectos[0] <= 0)
        return BadRequest(new { ok = false, error = "Los tickets no pertenecen a un mismo cliente vinculado." });

    // RFC and Razon are read from the first ticket only, on the basis that every ticket now shares
    // one IdProspecto.
    var primero = tickets[0];
    return Json(new
    {
        ok = true,
        idProspecto = primero.IdProspecto,
        rfc = primero.RFC,
        // Aviso recordatorio: confirmar que es el cliente correcto.
        razon = primero.Razon,
        tickets = tickets.Select(r => new
        {
            id = r.IdTicket,
            titulo = r.Titulo,
            // Contexto para que el cotizador sepa QUÉ se está cotizando sin
            // abrir cada ticket (un ticket puede llegar sin descripción).
            solucion = r.CierreJustificacion ?? ""
        })
    });
}
    }
}
