/*
 * Serves a customer's support tickets as a page plus JSON endpoints for listing, reading, replying
 * and creating. Every action is scoped to the business id read from the ClienteBE claim, and
 * answers 403 when that id is zero, so the ticket service only ever receives a positive customer
 * id. Reads return what the ticket service gives back, with display text, a CSS badge class and
 * reply flags added by the static state helpers at the end. Replies run the detail lookup first
 * and check the stored state before writing.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PortalCliente;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    // --- Portal del cliente ---
    // El cliente (rol Cliente) consulta y responde sus tickets.
    // Aislamiento por cliente: SIEMPRE derivado del
    // claim ClienteBE (jamás per-solicitud).
    [Route("portal-cliente")]
    [Authorize]
    public class PortalClienteController : Controller
    {
        /// <summary>
        /// Ticket service for list, detail, reply and create; every call receives the customer id
        /// alongside any ticket id.
        /// </summary>
        private readonly IPortalClienteTicketsService _tickets;
        /// <summary>
        /// Used only to reach the IBC connection when looking up the customer's name for a new
        /// ticket.
        /// </summary>
        private readonly IConnectionStringAccessor _cs;

        public PortalClienteController(
            IPortalClienteTicketsService tickets,
            IConnectionStringAccessor cs)
        {
            _tickets = tickets;
            _cs       = cs;
        }

        /// <summary>BE de negocio del cliente desde el claim (0 si no hay).</summary>
        private long ClienteBE()
        {
            // A missing claim gives null, which TryParse rejects, leaving be at 0, and a
            // non-numeric value also yields 0. The next line turns negatives such as "-5" into 0,
            // so callers only need to test be <= 0.
            long.TryParse(User.FindFirst("ClienteBE")?.Value, out var be);
            return be > 0 ? be : 0;
        }

        /// <summary>Remitente visual: login del usuario actual.</summary>
        private string Remitente() => User.Identity?.Name ?? "cliente";

        // ==========================================================
        // PÁGINA — Portal del cliente (tablero + lectura + respuesta)
        // ==========================================================

        [HttpGet("tickets")]
        [Authorize(Roles = "Cliente,Compras")]
        public IActionResult Tickets() => View("~/Modulos/Soporte/Views/HelpDesk/PortalCliente.cshtml");

        // ==========================================================
        // APIs portal del cliente (cliente desde el claim)
        // ==========================================================

        [HttpGet("api/tickets")]
        [Authorize(Roles = "Cliente,Compras")]
        public async Task<IActionResult> Listar()
        {
            var be = ClienteBE();
            if (be <= 0) return Forbid();
            var data = await _tickets.ListarAsync(be);
            // puedeResponder is true for every state except Archivado, so the page can decide per
            // row whether to offer a reply.
            return Json(new
            {
                ok = true,
                rows = data.Select(t => new
                {
                    t.IdTicket, t.Titulo, t.Estado,
                    t.FechaCreacion, t.UltimaRespuesta,
                    estadoTexto = EstadoUi(t.Estado), estadoClase = BadgeCss(t.Estado),
                    puedeResponder = EsAbierto(t.Estado)
                })
            });
        }

        [HttpGet("api/ticket/{id:int}")]
        [Authorize(Roles = "Cliente,Compras")]
        public async Task<IActionResult> Detalle(int id)
        {
            var be = ClienteBE();
            if (be <= 0) return Forbid();
            var d = await _tickets.DetalleAsync(id, be);
            // Any null detail gets the same 404, whatever reason the service had for returning
            // null.
            if (d == null) return NotFound(new { ok = false, error = "Ticket no encontrado." });
            var estado = d.Ticket.Estado;
            // puedeResponder and reabreAlResponder both come from the stored state through
            // EsArchivado, one as its negation and one directly.
            return Json(new
            {
                ok = true,
                ticket = d.Ticket,
                mensajes = d.Mensajes,
                estadoTexto = EstadoUi(estado), estadoClase = BadgeCss(estado),
                puedeResponder = EsAbierto(estado), reabreAlResponder = EsArchivado(estado)
            });
        }

        /// <summary>Respuesta del cliente a un ticket propio.</summary>
        public class ResponderReq { public string Cuerpo { get; set; } }
        [HttpPost("api/ticket/{id:int}/responder")]
        [Authorize(Roles = "Cliente,Compras")]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("PublicFormPolicy")]
        public async Task<IActionResult> Responder(int id, [FromBody] ResponderReq req)
        {
            var be = ClienteBE();
            if (be <= 0) return Forbid();
            // Whitespace-only bodies are rejected like empty ones. The 8000 limit counts
            // string.Length, which is measured in UTF-16 code units.
            if (string.IsNullOrWhiteSpace(req?.Cuerpo))
                return BadRequest(new { ok = false, error = "Escribe una respuesta." });
            if (req.Cuerpo.Length > 8000)
                return BadRequest(new { ok = false, error = "Cuerpo muy largo (máx. 8000)." });
            var d = await _tickets.DetalleAsync(id, be);   // verifica propiedad
            if (d == null) return NotFound(new { ok = false, error = "Ticket no encontrado." });
            // This check must follow the lookup because it needs the stored state. An Archivado
            // ticket gets 409, while any other state, including a blank one or resuelto, passes.
            if (!EsAbierto(d.Ticket.Estado))
                return StatusCode(409, new { ok = false, error = "Ticket cerrado o archivado." });
            // be is passed again to the write, and a false result is reported as the same 404 as a
            // failed lookup. Remitente falls back to "cliente" when the identity has no name.
            var ok = await _tickets.ResponderAsync(id, be, req.Cuerpo, Remitente());
            if (!ok) return NotFound(new { ok = false, error = "Ticket no encontrado." });
            return Json(new { ok = true });
        }

        /// <summary>El cliente crea un ticket nuevo a SU cuenta (cliente desde el claim).</summary>
        public class NuevoReq { public string Titulo { get; set; } public string Descripcion { get; set; } }

        /// <summary>(nombre, correo, telefono) del cliente desde la conexión IBC.</summary>
        private async Task<(string Nombre, string Correo, string Telefono)> DatosClienteAsync(long be)
        {
            try
            {
                // Any exception from the lookup is swallowed. A failed or blank lookup gives the
                // placeholder name, so be 42 becomes "Cliente 42". Correo and telefono are always
                // null here.
                var cliente = await _cs.GetConexionIBC().ObtenerClientePorBEAsync(be);
                return string.IsNullOrWhiteSpace(cliente) ? ($"Cliente {be}", null, null) : (cliente, null, null);
            }
            catch { return ($"Cliente {be}", null, null); }
        }
        [HttpPost("api/ticket/nuevo")]
        [Authorize(Roles = "Cliente,Compras")]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("PublicFormPolicy")]
        public async Task<IActionResult> Nuevo([FromBody] NuevoReq req)
        {
            var be = ClienteBE();
            if (be <= 0) return Forbid();
            if (string.IsNullOrWhiteSpace(req?.Titulo))
                return BadRequest(new { ok = false, error = "El asunto es obligatorio." });
            // Titulo must be non-blank and at most 200 characters. Descripcion may be null, in
            // which case it is sent as "", and is otherwise capped at 8000.
            if (req.Titulo.Length > 200 || (req.Descripcion?.Length ?? 0) > 8000)
                return BadRequest(new { ok = false, error = "Asunto o descripción demasiado largos." });
            // Because name lookup failures fall back to a placeholder, they never block ticket
            // creation. The new id is returned to the page.
            var (cliente, correo, telefono) = await DatosClienteAsync(be);
            var id = await _tickets.CrearAsync(be, req.Titulo, req.Descripcion ?? "", Remitente(),
                cliente, correo, telefono);
            return Json(new { ok = true, idTicket = id });
        }
        private static string EstadoUi(string estado)
        {
            // Archivado is shown as "Cerrado". Any other state keeps its first character
            // uppercased and the rest lowercased, so "ABIERTO" gives "Abierto" and "por_responder"
            // gives "Por_responder".
            if (string.IsNullOrWhiteSpace(estado)) return "—";
            if (estado.Equals("Archivado", StringComparison.OrdinalIgnoreCase)) return "Cerrado";
            return char.ToUpperInvariant(estado[0]) + estado.Substring(1).ToLowerInvariant();
        }
        private static string BadgeCss(string e)
        {
            // Matching is case-insensitive and Archivado is tested first. A blank state shares the
            // por_responder badge, and any unrecognised value gets badge-secondary.
            if (string.IsNullOrWhiteSpace(e)) return "badge-porrespon";
            if (EsArchivado(e))                       return "badge-archivado";
            if (e.Equals("abierto",   StringComparison.OrdinalIgnoreCase)) return "badge-abierto";
            if (e.Equals("plazo",     StringComparison.OrdinalIgnoreCase)) return "badge-plazo";
            if (e.Equals("asignado",  StringComparison.OrdinalIgnoreCase)) return "badge-asignado";
            if (e.Equals("resuelto",  StringComparison.OrdinalIgnoreCase)) return "badge-resuelto";
            if (e.Equals("pendiente", StringComparison.OrdinalIgnoreCase)) return "badge-pendiente";
            if (e.Equals("por_responder", StringComparison.OrdinalIgnoreCase)) return "badge-porrespon";
            return "badge-secondary";
        }
        private static bool EsArchivado(string e) => !string.IsNullOrWhiteSpace(e) && e.Equals("Archivado", StringComparison.OrdinalIgnoreCase);
        /// <summary>
        /// Open means only "not Archivado", so a blank or unknown state counts as open and can be
        /// replied to.
        /// </summary>
        private static bool EsAbierto(string e) => !EsArchivado(e);
    }
}
