/*
 * Exposes the back-office JSON endpoints for booking pages, reservations, blocked slots and sales
 * territories, plus one view action. Every action works out the acting user first. Supervisors may
 * act for any agent, and other users are pinned to their own user name or must own the target
 * record. Page and reservation data goes through the repository, blocked slots through the
 * availability service, and confirmation, cancellation and calendar output through the
 * notifications service. Write actions take JSON bodies and need an antiforgery token. Territory
 * actions are refused outright for non-supervisors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Booking;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

namespace EnlaceComercialPro.Modulos.Crm.Controllers
{
    /// <summary>
    /// Controlador del modulo de Booking Pages de CRM.
    /// 
    /// Administra las paginas, los bloqueos, las reservas y los territorios.
    /// </summary>
    [Route("Crm/Booking")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CRM.Booking")]
    [Authorize(Policy = "Crm.Read")]
    public class BookingController : Controller
    {
        /// <summary>
        /// Data access for pages, reservations, reservation owners and territories; most calls pass
        /// the caller's user name along with the id.
        /// </summary>
        private readonly IBookingRepository _repo;
        /// <summary>
        /// Handles blocked time slots: listing, creating and deleting them.
        /// </summary>
        private readonly IBookingDisponibilidadService _disp;
        /// <summary>
        /// Sends confirmation and cancellation notices and builds the .ics bytes for a reservation.
        /// </summary>
        private readonly IBookingNotificacionesService _notif;

        public BookingController(IBookingRepository repo, IBookingDisponibilidadService disp, IBookingNotificacionesService notif)
        {
            _repo = repo;
            _disp = disp;
            _notif = notif;
        }

        /// <summary>GET /Crm/Booking - pagina "Booking Pages".</summary>
        [HttpGet("")]
        public IActionResult Index()
        {
            ViewData["Title"] = "Booking Pages";
            ViewBag.ModuloCrm = true;
            return View();
        }

        // ==================================================================
        // API DE PAGINAS (admin)
        // ==================================================================

        /// <summary>GET /Crm/Booking/api/paginas</summary>
        [HttpGet("api/paginas")]
        public async Task<IActionResult> ListarPaginas([FromQuery] string? usuario)
        {
            // A supervisor's optional query value, which may be null, is passed to the repository
            // unchanged; anyone else always gets only their own pages.
            var user = User.EsSupervisor() ? usuario : User.GetUserName();
            var data = await _repo.ListarPaginasAsync(user);
            return Json(new { ok = true, rows = data });
        }

        /// <summary>GET /Crm/Booking/api/paginas/{id} - detalle de una pagina.</summary>
        [HttpGet("api/paginas/{id:int}")]
        public async Task<IActionResult> GetPagina(int id)
        {
            // The lookup is always scoped to the caller's own user name, even for supervisors; a
            // null result becomes 404.
            var user = User.GetUserName();
            var data = await _repo.GetPaginaAsync(id, user);
            if (data == null) return NotFound();
            return Json(new { ok = true, pagina = data });
        }

        /// <summary>POST /Crm/Booking/api/paginas/guardar</summary>
        [HttpPost("api/paginas/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarPagina([FromBody] BookingPaginaReq req, [FromServices] ILeadRoutingService routing)
        {
            // Solo un supervisor puede editar paginas que no son suyas
            if (!User.EsSupervisor())
            {
                // A non-supervisor's body value is overwritten, so the page is always saved under
                // the caller.
                req.Usuario = User.GetUserName();
            }
            else if (!string.IsNullOrWhiteSpace(req.Usuario))
            {
                // El supervisor elige el agente: debe estar enrolado
                var agenteValido = await routing.AgenteValidoAsync(req.Usuario);
                // A null result means the name is not an enrolled agent. Otherwise the returned
                // value replaces the typed one, so the page stores the form the routing service
                // gives back.
                if (agenteValido == null)
                    return BadRequest(new { ok = false, error = $"'{req.Usuario.Trim()}' no es un agente valido." });
                // A supervisor who leaves Usuario blank reaches the required-field check below
                // with it still blank and gets a 400.
                req.Usuario = agenteValido;
            }

            // An invalid color is dropped to null rather than rejected.
            if (!Crm.Lib.Colores.esValido(req.Color)) req.Color = null;

            if (string.IsNullOrWhiteSpace(req.Slug) || string.IsNullOrWhiteSpace(req.Titulo) || string.IsNullOrWhiteSpace(req.Usuario))
                return BadRequest(new { ok = false, error = "Slug, titulo y usuario son requeridos." });

            // Normalizing before the regex means "Mi-Pagina " is checked and stored as
            // "mi-pagina".
            req.Slug = req.Slug.Trim().ToLowerInvariant();
            // The pattern accepts one character, or 3 to 40 that start and end with a letter or
            // digit. The length check then rejects the one-character case. For example, "a" passes
            // the regex but fails the length check, "ab" fails the regex, and "a-b" passes both.
            if (!System.Text.RegularExpressions.Regex.IsMatch(req.Slug, @"^[a-z0-9](?:[a-z0-9\-]{1,38}[a-z0-9])?$")
                || req.Slug.Length < 3 || req.Slug.Length > 40)
                return BadRequest(new { ok = false, error = "El slug solo admite minusculas, numeros y guiones (entre 3 y 40 caracteres)." });

            if (req.Titulo.Length > 200) return BadRequest(new { ok = false, error = "El titulo es demasiado largo." });
            // Duration runs from 5 to 480 minutes; the same value is used below to check that at
            // least one slot fits the schedule.
            if (req.DuracionMinutos < 5 || req.DuracionMinutos > 480) return BadRequest(new { ok = false, error = "Duracion invalida." });
            if (req.BufferMinutos < 0 || req.BufferMinutos > 120) return BadRequest(new { ok = false, error = "Buffer invalido." });

            // Both times must parse, and start plus duration must not pass the end. For example,
            // 09:00 with 60 minutes and an end of 09:30 is rejected, while an end of 10:00 passes.
            if (!TimeSpan.TryParse(req.HorarioInicio ?? "", out var tsIni) || !TimeSpan.TryParse(req.HorarioFin ?? "", out var tsFin)
                || tsIni < TimeSpan.Zero || tsFin > TimeSpan.FromHours(24) || tsIni.Add(TimeSpan.FromMinutes(req.DuracionMinutos)) > tsFin)
                return BadRequest(new { ok = false, error = "Horario invalido." });

            // Day numbers are 0 to 6 and must be comma-separated.
            var dias = (req.DiasSemana ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries)
                .Select(d => d.Trim()).ToList();
            // An empty or missing list gives zero entries and is rejected, as is any piece that is
            // not an integer in range.
            if (dias.Count == 0 || dias.Any(d => !int.TryParse(d, out var n) || n < 0 || n > 6))
                return BadRequest(new { ok = false, error = "Dias de la semana invalidos." });
            // Repeats are removed in first-seen order, so " 1, 3,3" is stored as "1,3".
            req.DiasSemana = string.Join(",", dias.Distinct());

            // La pagina existente debe ser accesible para el usuario
            if (!User.EsSupervisor() && req.IdPagina.HasValue && req.IdPagina > 0)
            {
                // For an existing page this is the same lookup used by GetPagina, scoped to the
                // caller's user name. A null result returns 403 before anything is written; a new
                // page (no id, or an id of 0 or less) skips the check.
                var existente = await _repo.GetPaginaAsync(req.IdPagina.Value, User.GetUserName());
                if (existente == null) return Forbid();
            }

            try
            {
                // The repository is expected to return the id of the saved page.
                var id = await _repo.GuardarPaginaAsync(req);
                return Json(new { ok = true, idPagina = id });
            }
            catch (Microsoft.Data.SqlClient.SqlException ex) when (ex.Number == 2601 || ex.Number == 2627)
            {
                // SQL Server errors 2601 and 2627 are unique-key violations. Here they are
                // reported as a slug conflict (409), and any other SqlException propagates.
                return Conflict(new { ok = false, error = "Ya existe una pagina con ese slug." });
            }
        }

        /// <summary>POST /Crm/Booking/api/paginas/{id}/eliminar</summary>
        [HttpPost("api/paginas/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarPagina(int id)
        {
            // No ownership check is made here; the caller's user name is passed to the repository
            // with the id.
            await _repo.EliminarPaginaAsync(id, User.GetUserName());
            return Json(new { ok = true });
        }

        // ==================================================================
        // API DE RESERVAS (admin)
        // ==================================================================

        /// <summary>GET /Crm/Booking/api/reservas</summary>
        [HttpGet("api/reservas")]
        public async Task<IActionResult> ListarReservas([FromQuery] int? idPagina)
        {
            // The optional page filter and the caller's user name are both passed through, with no
            // supervisor branch.
            var data = await _repo.ListarReservasAsync(idPagina, User.GetUserName());
            return Json(new { ok = true, rows = data });
        }

        /// <summary>POST /Crm/Booking/api/reservas/{id}/cancelar - cancela la reserva y,
        /// si se cancelo, envia el aviso de cancelacion.</summary>
        [HttpPost("api/reservas/{id:int}/cancelar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> CancelarReserva(int id)
        {
            if (!User.EsSupervisor())
            {
                // If the owner lookup returns null, the comparison fails and the request gets 403.
                // Names are compared without regard to case.
                var dueno = await _repo.DuenoDeReservaAsync(id);
                if (!string.Equals(dueno, User.GetUserName(), StringComparison.OrdinalIgnoreCase))
                    return Forbid();
            }
            // The cancellation notice is sent only when the repository reports the reservation was
            // cancelled. The response still says ok=true when it was not.
            var ok = await _repo.CancelarReservaAsync(id);
            if (ok) await _notif.EnviarCancelacionAsync(id);
            return Json(new { ok = true });
        }

        /// <summary>POST /Crm/Booking/api/reservas/{id}/reenviar-confirmacion</summary>
        [HttpPost("api/reservas/{id:int}/reenviar-confirmacion")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ReenviarConfirmacion(int id)
        {
            if (!User.EsSupervisor())
            {
                var dueno = await _repo.DuenoDeReservaAsync(id);
                if (!string.Equals(dueno, User.GetUserName(), StringComparison.OrdinalIgnoreCase))
                    return Forbid();
            }
            // Unlike cancellation, the response passes on the notification service's own ok and
            // error values.
            var (ok, error) = await _notif.EnviarConfirmacionAsync(id);
            return Json(new { ok, error });
        }

        /// <summary>GET /Crm/Booking/api/reservas/{id}/ics - invitacion .ics.</summary>
        [HttpGet("api/reservas/{id:int}/ics")]
        public async Task<IActionResult> Ics(int id)
        {
            if (!User.EsSupervisor())
            {
                var dueno = await _repo.DuenoDeReservaAsync(id);
                if (!string.Equals(dueno, User.GetUserName(), StringComparison.OrdinalIgnoreCase))
                    return Forbid();
            }
            var bytes = await _notif.GenerarIcsAsync(id);
            // An empty byte array is treated as "no reservation" and returns 404 instead of an
            // empty file.
            if (bytes.Length == 0) return NotFound();
            return File(bytes, "text/calendar; charset=utf-8", $"invitacion-{id}.ics");
        }

        // ==================================================================
        // API DE BLOQUEOS (admin)
        // ==================================================================

        [HttpGet("api/bloqueos")]
        public async Task<IActionResult> ListarBloqueos([FromQuery] int? idPagina, [FromQuery] string? usuario)
        {
            // Same rule as page listing: supervisors choose the agent, which may be null, and
            // others are fixed to themselves.
            var user = User.EsSupervisor() ? usuario : User.GetUserName();
            var data = await _disp.ListarBloqueosAsync(idPagina, user);
            return Json(new { ok = true, rows = data });
        }

        /// <summary>
        /// Blocks a time range, either for a page or for a user in general.
        /// </summary>
        [HttpPost("api/bloqueos/crear")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> CrearBloqueo([FromBody] BookingBloqueoReq req)
        {
            // Equal start and end are rejected too, so a block always has a positive length.
            if (req.FechaFin <= req.FechaInicio)
                return BadRequest(new { ok = false, error = "La fecha de fin debe ser posterior al inicio." });

            if (!User.EsSupervisor())
            {
                // A non-supervisor's block is always filed under their own name. If they name a
                // page, it must also be visible to them; otherwise they get 403. Supervisors keep
                // whatever Usuario and page the body sends.
                req.Usuario = User.GetUserName();
                if (req.IdPagina.HasValue && req.IdPagina > 0)
                {
                    var pagina = await _repo.GetPaginaAsync(req.IdPagina.Value, User.GetUserName());
                    if (pagina == null) return Forbid();
                }
            }

            var id = await _disp.CrearBloqueoAsync(req);
            return Json(new { ok = true, idBloqueo = id });
        }

        [HttpPost("api/bloqueos/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarBloqueo(int id)
        {
            // Ownership is left to the availability service, which receives the caller's user
            // name.
            await _disp.EliminarBloqueoAsync(id, User.GetUserName());
            return Json(new { ok = true });
        }

        // ==================================================================
        // API DE TERRITORIOS (jerarquia de venta, admin)
        // ==================================================================

        /// <summary>GET /Crm/Booking/api/territorios - lista plana. Solo supervisor.</summary>
        [HttpGet("api/territorios")]
        public async Task<IActionResult> ListarTerritorios()
        {
            // Territories can be reached only by supervisors; everyone else gets 403 before any
            // data access.
            if (!User.EsSupervisor()) return Forbid();
            var data = await _repo.ListarTerritoriosAsync();
            return Json(new { ok = true, rows = data });
        }

        /// <summary>GET /Crm/Booking/api/territorios/{id} (detalle).</summary>
        [HttpGet("api/territorios/{id:int}")]
        public async Task<IActionResult> GetTerritorio(int id)
        {
            if (!User.EsSupervisor()) return Forbid();
            var data = await _repo.GetTerritorioAsync(id);
            if (data == null) return NotFound();
            return Json(new { ok = true, territorio = data });
        }

        /// <summary>POST /Crm/Booking/api/territorios/guardar</summary>
        [HttpPost("api/territorios/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarTerritorio([FromBody] TerritorioReq req, [FromServices] ILeadRoutingService routing)
        {
            if (!User.EsSupervisor()) return Forbid();
            if (string.IsNullOrWhiteSpace(req.Nombre) || string.IsNullOrWhiteSpace(req.UsuarioPrimario))
                return BadRequest(new { ok = false, error = "Nombre y usuario primario son requeridos." });

            // The primary agent is replaced by the value the routing service returns, in the same
            // way as page owners.
            var primario = await routing.AgenteValidoAsync(req.UsuarioPrimario);
            if (primario == null) return BadRequest(new { ok = false, error = $"'{req.UsuarioPrimario.Trim()}' no es un agente valido." });
            req.UsuarioPrimario = primario;

            // A blank secondary list is left untouched and saved as received.
            if (!string.IsNullOrWhiteSpace(req.UsuariosSecundarios))
            {
                var limpios = new List<string>();
                // Entries may be separated by commas or semicolons. Each one is validated, and the
                // first invalid one stops the whole save with a 400.
                foreach (var u in req.UsuariosSecundarios.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    if (string.IsNullOrWhiteSpace(u)) continue;
                    var val = await routing.AgenteValidoAsync(u);
                    if (val == null) return BadRequest(new { ok = false, error = $"'{u.Trim()}' no es un agente valido." });
                    // Duplicates are removed ignoring case after normalization, and the list is
                    // stored comma-separated. For example, if both "ana" and "ANA" come back as
                    // the same agent, it is kept once. Input made only of separators gives an
                    // empty string.
                    if (!limpios.Contains(val, StringComparer.OrdinalIgnoreCase)) limpios.Add(val);
                }
                req.UsuariosSecundarios = string.Join(",", limpios);
            }

            // The repository is expected to return the territory's id, which is sent back to the
            // client.
            var id = await _repo.GuardarTerritorioAsync(req);
            return Json(new { ok = true, idTerritorio = id });
        }

        /// <summary>POST /Crm/Booking/api/territorios/{id}/eliminar</summary>
        [HttpPost("api/territorios/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarTerritorio(int id)
        {
            if (!User.EsSupervisor()) return Forbid();
            // Deletion needs only the supervisor check; there is no per-user scoping.
            await _repo.EliminarTerritorioAsync(id);
            return Json(new { ok = true });
        }
    }
}
