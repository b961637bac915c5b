/*
 * Exposes the help desk's HTTP endpoints under Crm/HelpDesk. Every action inherits the class-level
 * read policy, the ownership filter, the module check and the permission check; actions that
 * change data also need the admin or write policy and an antiforgery token. Catalogue and template
 * endpoints pass their input straight to a service and reply {ok:true}. The closure, level and
 * assignment endpoints first check the route id and the caller's NameIdentifier claim, and then
 * hand the change to a service resolved per request. After a closure request, approval or
 * rejection succeeds, ticket rows are read with SQL to build a notification, which is sent
 * best-effort.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Crm.Servicios.ClientesLorlerel;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Catalogos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Ia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Resumen;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Vinculos;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    /// <summary>
    /// Help Desk (Crm/HelpDesk). Permiso requerido: CrmHelpDesk.Tickets.
    /// </summary>
    [Authorize(Policy = "Crm.HelpDeskRead")]
    [TypeFilter(typeof(HelpDeskOwnershipFilter))]
    [Route("Crm/HelpDesk")]
    [ModuloActivo("MOD_CRM")]
		[RequiresPermission("CrmHelpDesk.Tickets")]
	public partial class HelpDeskController : Controller
    {
        /// <summary>
        /// Database access used by the approve and reject handlers to read the latest closure
        /// request and the ticket title with parameterized SQL.
        /// </summary>
        private readonly ICrmDbContext _crmDb;
        private readonly IHelpDeskRepository _repo;
        /// <summary>
        /// Reply-template store used by GuardarPlantilla and EliminarPlantilla; template listing
        /// goes through IHelpDeskCatalogosService instead.
        /// </summary>
        private readonly ICatalogosService _cat;
        private readonly SynoBex.Modulos.Soporte.Servicios.HelpDesk.Csat.ICsatService _csat;
        private readonly IAdjuntosService _adj;
        private readonly SynoBex.Modulos.Soporte.Servicios.HelpDesk.Vinculos.IVinculosService _vin;
        private readonly SynoBex.Modulos.Soporte.Servicios.HelpDesk.Tiempo.ITiempoService _tiempo;
        /// <summary>
        /// Serves the policy and licence reads at the end of the controller, keyed either by ticket
        /// id or by prospect id.
        /// </summary>
        private readonly SynoBex.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia.IPolizaLicenciaService _polizaLic;
        /// <summary>
        /// Reads and saves the CRM classification of a ticket.
        /// </summary>
        private readonly SynoBex.Modulos.Soporte.Servicios.HelpDesk.IHelpDeskExtrasService _extras;
        private readonly SynoBex.Modulos.Soporte.Servicios.HelpDesk.Resumen.IHelpDeskResumenService _resumen;
        private readonly SynoBex.Modulos.Soporte.Servicios.HelpDesk.Ia.IHelpDeskIaService _ia;
        private readonly IClientesLorlerelService _lorlerel;
        /// <summary>
        /// Backs the whole cat-admin API: categories, activity types, teams with their members, and
        /// skills.
        /// </summary>
        private readonly IHelpDeskCatalogosAdminService _catAdmin;

        /// <summary>
        /// Guarda o actualiza una plantilla de respuesta. Admin.
        /// </summary>
        [HttpPost("api/plantillas")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarPlantilla(
            [FromBody] SynoBex.Modulos.Soporte.Modelos.HelpDeskPlantillaDto p)
        {
            // The reply is always {ok:true} once the service call returns; any exception from the
            // service propagates to the pipeline instead of becoming an ok=false body.
            await _cat.GuardarPlantillaAsync(p);
            return Json(new { ok = true });
        }

        /// <summary>
        /// Elimina (soft) una plantilla de respuesta. Admin.
        /// </summary>
        [HttpDelete("api/plantillas/{idPlantilla:int}")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarPlantilla(int idPlantilla)
        {
            // The int route constraint means a non-numeric id never reaches this action, so the
            // service only ever receives an integer.
            await _cat.EliminarPlantillaAsync(idPlantilla);
            return Json(new { ok = true });
        }

        /// <summary>Muestra la SPA administrativa de catálogos.</summary>
        [HttpGet("catalogos")]
        public IActionResult Catalogos()
        {
            // Title and HdTab are read by the layout and view, and HdTab marks which help desk tab
            // is highlighted.
            ViewData["Title"] = "Mantenimiento de catálogos — Help Desk";
            ViewBag.HdTab = "catalogos";
            // The full path is needed because the view lives under Modulos/Soporte rather than the
            // default Views/HelpDesk folder that a bare View() call would search.
            return View("~/Modulos/Soporte/Views/HelpDesk/HdCatalogosAdmin.cshtml");
        }

        // ── API multi-catálogo ───────────────────────────────────
        [HttpGet("api/cat-admin/categorias")]
        public async Task<IActionResult> CatAdminCategorias([FromQuery] bool soloActivas = false)
            => Json(await _catAdmin.ListarCategoriasAsync(soloActivas));

        /// <summary>
        /// Each catalogue follows one pattern: the list GET has only the class-level read policy
        /// and defaults its soloActivas flag to false, so inactive rows are included unless the
        /// caller asks otherwise. Save and delete are POSTs that need the admin policy and an
        /// antiforgery token, and both answer {ok:true}.
        /// </summary>
        [HttpPost("api/cat-admin/categorias/guardar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarCategoriaHd(
            [FromBody] SynoBex.Modulos.Soporte.Modelos.HdCategoriaDto c)
        { await _catAdmin.GuardarCategoriaAsync(c); return Json(new { ok = true }); }

        /// <summary>
        /// Deletion is a POST to an /eliminar path rather than an HTTP DELETE, which differs from
        /// the reply-template endpoint above.
        /// </summary>
        [HttpPost("api/cat-admin/categorias/{idCategoria:int}/eliminar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarCategoriaHd(int idCategoria)
        { await _catAdmin.EliminarCategoriaAsync(idCategoria); return Json(new { ok = true }); }

        /// <summary>
        /// Activity types are listed with the same inactive-inclusive default as categories.
        /// </summary>
        [HttpGet("api/cat-admin/tipos-actividad")]
        public async Task<IActionResult> CatAdminTiposActividad([FromQuery] bool soloActivas = false)
            => Json(await _catAdmin.ListarTiposActividadAsync(soloActivas));

        /// <summary>
        /// The activity-type DTO is bound from the JSON body and forwarded unchanged.
        /// </summary>
        [HttpPost("api/cat-admin/tipos-actividad/guardar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarTipoActividadHd(
            [FromBody] SynoBex.Modulos.Soporte.Modelos.HdTipoActividadDto t)
        { await _catAdmin.GuardarTipoActividadAsync(t); return Json(new { ok = true }); }

        /// <summary>
        /// Activity types are keyed by a string code, so there is no route constraint and any
        /// non-empty path segment reaches the service.
        /// </summary>
        [HttpPost("api/cat-admin/tipos-actividad/{codigo}/eliminar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarTipoActividadHd(string codigo)
        { await _catAdmin.EliminarTipoActividadAsync(codigo); return Json(new { ok = true }); }

        /// <summary>
        /// This list uses a soloActivos flag, not soloActivas, so the query-string key differs from
        /// the other catalogues.
        /// </summary>
        [HttpGet("api/cat-admin/equipos")]
        public async Task<IActionResult> CatAdminEquipos([FromQuery] bool soloActivos = false)
            => Json(await _catAdmin.ListarEquiposAsync(soloActivos));

        /// <summary>
        /// The team DTO is forwarded unchanged; membership is handled separately by the miembros
        /// endpoints.
        /// </summary>
        [HttpPost("api/cat-admin/equipos/guardar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarEquipoHd(
            [FromBody] SynoBex.Modulos.Soporte.Modelos.HdEquipoDto e)
        { await _catAdmin.GuardarEquipoAsync(e); return Json(new { ok = true }); }

        /// <summary>
        /// Teams are deleted by integer id, following the same POST /eliminar pattern.
        /// </summary>
        [HttpPost("api/cat-admin/equipos/{idEquipo:int}/eliminar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarEquipoHd(int idEquipo)
        { await _catAdmin.EliminarEquipoAsync(idEquipo); return Json(new { ok = true }); }

        /// <summary>
        /// Body of the team-members save: the complete list of user identifiers that should make up
        /// the team.
        /// </summary>
        public sealed class MiembrosEquipoReq
        {
            /// <summary>
            /// Null when the JSON omits the property.
            /// </summary>
            public List<string>? Usuarios { get; set; }
        }

        /// <summary>
        /// Unlike the other catalogue GETs, listing members requires the admin policy.
        /// </summary>
        [HttpGet("api/cat-admin/equipos/{idEquipo:int}/miembros")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        public async Task<IActionResult> MiembrosEquipoHd(int idEquipo)
            => Json(await _catAdmin.ListarMiembrosEquipoAsync(idEquipo));

        /// <summary>
        /// The team id comes from the route, while the member list comes from the body.
        /// </summary>
        [HttpPost("api/cat-admin/equipos/{idEquipo:int}/miembros/guardar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarMiembrosEquipoHd(int idEquipo, [FromBody] MiembrosEquipoReq req)
        {
            // A missing body or a missing Usuarios list is passed as an empty list, so the replace
            // call never receives null.
            await _catAdmin.ReemplazarMiembrosEquipoAsync(idEquipo, req?.Usuarios ?? new List<string>());
            // Success is reported without returning the stored membership; the client has to call
            // the members GET to see it.
            return Json(new { ok = true });
        }

        /// <summary>
        /// Skills are listed with the same soloActivas default of false.
        /// </summary>
        [HttpGet("api/cat-admin/skills")]
        public async Task<IActionResult> CatAdminSkills([FromQuery] bool soloActivas = false)
            => Json(await _catAdmin.ListarSkillsAsync(soloActivas));

        /// <summary>
        /// The skill DTO is forwarded unchanged.
        /// </summary>
        [HttpPost("api/cat-admin/skills/guardar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarSkillHd(
            [FromBody] SynoBex.Modulos.Soporte.Modelos.HdSkillDto s)
        { await _catAdmin.GuardarSkillAsync(s); return Json(new { ok = true }); }

        /// <summary>
        /// Skills are deleted by integer id.
        /// </summary>
        [HttpPost("api/cat-admin/skills/{idSkill:int}/eliminar")]
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarSkillHd(int idSkill)
        { await _catAdmin.EliminarSkillAsync(idSkill); return Json(new { ok = true }); }

        // ── Aprobación de cierre ───────────────────────

        public sealed class SolicitudCierreRequest
        {
            /// <summary>
            /// Optional free-text note attached to the closure request; null when the body omits it
            /// or is empty.
            /// </summary>
            public string? Observacion { get; set; }
            /// <summary>
            /// Optional hours value forwarded to the closure service as-is, with no range check
            /// here.
            /// </summary>
            public decimal? Horas { get; set; }
        }

        /// <summary>
        /// Solicita el cierre del ticket. Si la solicitud se registra, se
        /// notifica a los aprobadores.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/solicitar-cierre")]
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> ApiSolicitarCierre(int id,
            [FromBody] SolicitudCierreRequest req,
            [FromServices] ICrmDbContext db,
            [FromServices] INotificacionesService notif)
        {
            // The id check runs before anything else; like the other JSON errors here, the
            // response still has HTTP status 200 with ok=false.
            if (id <= 0) return new JsonResult(new { ok = false, error = "id inválido" });
            var claims = HttpContext.User.Claims;
            // The acting user is the NameIdentifier claim; without it the request stops before any
            // service call.
            var userId = claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.NameIdentifier)?.Value;
            if (string.IsNullOrWhiteSpace(userId))
                return new JsonResult(new { ok = false, error = "Sesión sin usuario" });

            // The closure service is resolved from the request's services, and its (ok, msg) tuple
            // is echoed to the client unchanged.
            var (ok2, msg) = await HttpContext.RequestServices
                .GetRequiredService<IHelpDeskCerrarService>()
                .SolicitarCerrarAsync(id, userId!, req?.Observacion, req?.Horas);
            // Notifications are sent only when the request was actually recorded.
            if (ok2)
            {
                try
                {
                    // SITUACION is read after the request has been recorded, so the title reflects
                    // the ticket's state after the service call.
                    var situacion = await db.ExecuteScalarAsync<string?>(
                        "SELECT SITUACION FROM dbo.HDT_TICKET WHERE ID_TICKET = @_0", id);
                    // The LEFT JOIN keeps the ticket row even when CREADO_POR matches no user, and
                    // NOMBRE is then null.
                    var ticket    = await db.QueryFirstOrDefaultAsync<dynamic>(
                        @"SELECT t.TITULO, u.NOMBRE
                          FROM dbo.HDT_TICKET t
                          LEFT JOIN dbo.HDT_USUARIO u ON u.ID_USUARIO = t.CREADO_POR
                          WHERE t.ID_TICKET = @_0", id);
                    // The comparison ignores case, so "AutTer" and "autter" both pick the
                    // early-closure title; any other value, or null, gets the standard one.
                    string notifTitulo = string.Equals(situacion, "AutTer", StringComparison.OrdinalIgnoreCase)
                        ? "Solicitud de cierre anticipado" : "Solicitud de cierre de ticket";
                    // usuarioDestino is null here, so choosing the recipients is left to the
                    // notification service. Prefixing string.Empty forces the dynamic column to a
                    // string, so a null TITULO or NOMBRE becomes "".
                    await notif.CrearNotificacionAsync(
                        claims,
                        usuarioDestino:   null,
                        tipo:             "SOLICITUD_CIERRE",
                        titulo:           notifTitulo,
                        contenido:        ticket != null ? string.Empty + ticket.TITULO : null,
                        enlaceUrl:        "/Crm/HelpDesk#Tk" + id,
                        entidadRelacionada: "HelpDesk.Ticket." + id,
                        identificadorRegistro: "#Tk" + id,
                        clienteNombre:    null,
                        nombreAnimo:      ticket != null ? string.Empty + ticket.NOMBRE : null);
                }
                catch { /* notificación best-effort; la solicitud ya quedó registrada */ }
            }
            // The result reflects only the closure service, whether or not the notification step
            // threw.
            return new JsonResult(new { ok = ok2, msg });
        }

        /// <summary>
        /// El aprobador autenticado confirma el cierre pendiente; si se aprueba,
        /// se notifica a quien lo solicitó.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/aprobar-cierre")]
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> ApiAprobarCierre(int id,
            [FromServices] INotificacionesService notif)
        {
            // Same id guard as the request endpoint.
            if (id <= 0) return new JsonResult(new { ok = false, error = "id inválido" });
            // The approver is the authenticated caller; this endpoint takes no body.
            var userId = HttpContext.User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.NameIdentifier)?.Value;
            if (string.IsNullOrWhiteSpace(userId))
                return new JsonResult(new { ok = false, error = "Sesión sin usuario" });

            // Approval is delegated to the closure service, which decides whether this user may
            // approve.
            var (ok2, msg) = await HttpContext.RequestServices
                .GetRequiredService<IHelpDeskCerrarService>()
                .AprobarCerrarAsync(id, userId!);
            // Notification runs only after a successful approval.
            if (ok2)
            {
                try
                {
                    // The requester is the CREADO_POR of the most recent SolCierre follow-up,
                    // taken by the highest SECUENCIA. This query runs after the approval.
                    var solicitadoPor = await _crmDb.ExecuteScalarAsync<string?>(
                        @"SELECT TOP 1 CREADO_POR
                          FROM dbo.HDT_SEGUIMIENTO
                          WHERE ID_TICKET = @_0 AND TIPO = 'SolCierre'
                          ORDER BY SECUENCIA DESC", id);
                    // Only the title is needed, for the notification content.
                    var ticket = await _crmDb.QueryFirstOrDefaultAsync<dynamic>(
                        "SELECT TITULO FROM dbo.HDT_TICKET WHERE ID_TICKET = @_0", id);
                    // When no SolCierre row exists, no notification is sent, and the approval
                    // result is still returned.
                    if (!string.IsNullOrWhiteSpace(solicitadoPor))
                    {
                        // The notification goes directly to the requester, which differs from the
                        // request notification, whose recipient is null.
                        await notif.CrearNotificacionAsync(
                            HttpContext.User.Claims,
                            usuarioDestino:   solicitadoPor,
                            tipo:             "APROBACION_CIERRE",
                            titulo:           "Tu solicitud de cierre fue aprobada",
                            contenido:        ticket != null ? string.Empty + ticket.TITULO : null,
                            enlaceUrl:        "/Crm/HelpDesk#Tk" + id,
                            entidadRelacionada: "HelpDesk.Ticket." + id,
                            identificadorRegistro: "#Tk" + id);
                    }
                }
                catch { }
            }
            // Any exception in the notification block is swallowed, so the approval result is
            // always what reaches the client.
            return new JsonResult(new { ok = ok2, msg });
        }

        /// <summary>
        /// Un aprobador rechaza el cierre pendiente; si se rechaza, se notifica
        /// a quien lo solicitó.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/rechazar-cierre")]
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> ApiRechazarCierre(int id,
            [FromBody] System.Text.Json.JsonElement body,
            [FromServices] INotificacionesService notif)
        {
            // Same id guard and claim check as the other closure endpoints.
            if (id <= 0) return new JsonResult(new { ok = false, error = "id inválido" });
            var userId = HttpContext.User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.NameIdentifier)?.Value;
            if (string.IsNullOrWhiteSpace(userId))
                return new JsonResult(new { ok = false, error = "Sesión sin usuario" });

            // The observation is optional and stays null unless the body supplies a string.
            string? observacion = null;
            // If the body is not a JSON object or the value is not a string, the exception is
            // caught and the observation stays null; a JSON null also gives null.
            try { if (body.TryGetProperty("observacion", out var o)) observacion = o.GetString(); } catch { }

            // The requester is read before the rejection is applied, so the lookup sees the
            // follow-up rows as they were before RechazarCerrarAsync runs.
            var solicitadoPor = await _crmDb.ExecuteScalarAsync<string?>(
                @"SELECT TOP 1 CREADO_POR
                  FROM dbo.HDT_SEGUIMIENTO
                  WHERE ID_TICKET = @_0 AND TIPO = 'SolCierre'
                  ORDER BY SECUENCIA DESC", id);

            // The rejection, with its optional observation, is delegated to the closure service.
            var (ok2, msg) = await HttpContext.RequestServices
                .GetRequiredService<IHelpDeskCerrarService>()
                .RechazarCerrarAsync(id, userId!, observacion);
            if (ok2)
            {
                try
                {
                    // True when the caller rejected their own request, compared
                    // case-insensitively; in that case nobody is notified.
                    var soyRechazado = !string.IsNullOrWhiteSpace(solicitadoPor) &&
                                       string.Equals(solicitadoPor, userId, StringComparison.OrdinalIgnoreCase);
                    if (!soyRechazado && !string.IsNullOrWhiteSpace(solicitadoPor))
                    {
                        // For example, ticket 42 with the observation "falta evidencia" gives the
                        // content "#Tk42 — falta evidencia"; without an observation it is just
                        // "#Tk42".
                        await notif.CrearNotificacionAsync(
                            HttpContext.User.Claims,
                            usuarioDestino:   solicitadoPor!,
                            tipo:             "RECHAZO_CIERRE",
                            titulo:           "Tu solicitud de cierre fue rechazada",
                            contenido:        "#Tk" + id + (!string.IsNullOrWhiteSpace(observacion) ? " — " + observacion : string.Empty),
                            enlaceUrl:        "/Crm/HelpDesk#Tk" + id,
                            entidadRelacionada: "HelpDesk.Ticket." + id,
                            identificadorRegistro: "#Tk" + id);
                    }
                }
                catch { }
            }
            // Notification failures never change the returned result.
            return new JsonResult(new { ok = ok2, msg });
        }

        // ── Cambio de nivel (vista Kanban con sub-columnas) ─────────────

        public sealed class CambioNivelReq
        {
            public int? IdNivel { get; set; }   // null limpia el nivel
        }

        /// <summary>Cambia el nivel técnico de un ticket.</summary>
        [HttpPost("api/ticket/{id:int}/nivel")]
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> ApiNivel(int id, [FromBody] CambioNivelReq req)
        {
            // Same id guard and claim check used by every ticket write.
            if (id <= 0) return new JsonResult(new { ok = false, error = "id inválido" });
            var userId = HttpContext.User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.NameIdentifier)?.Value;
            if (string.IsNullOrWhiteSpace(userId))
                return new JsonResult(new { ok = false, error = "Sesión sin usuario" });
            // A missing body also passes null, which has the same effect as an explicit null
            // IdNivel.
            var (ok2, msg) = await HttpContext.RequestServices
                .GetRequiredService<IHelpDeskTicketService>()
                .CambiarNivelAsync(id, req?.IdNivel, userId!);
            // The service's (ok, msg) is returned unchanged.
            return new JsonResult(new { ok = ok2, msg });
        }

        // ── Asignar ticket ──────────────────────────────────────────────

        public sealed class AsignarReq
        {
            /// <summary>
            /// Used only when Automatica is not true, and may be null.
            /// </summary>
            public string? UsuarioSoporte { get; set; }
            /// <summary>
            /// Optional team target, forwarded alongside UsuarioSoporte.
            /// </summary>
            public int? IdEquipo { get; set; }
            public bool? Automatica { get; set; }         // true = usar el motor por reglas
        }

        /// <summary>
        /// Asigna un ticket a un usuario de soporte, a un equipo
        /// completo o, con <c>automatica=true</c>, delega la elección
        /// al motor por reglas.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/asignar")]
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> ApiAsignar(int id, [FromBody] AsignarReq req)
        {
            // The id guard and user check run before either assignment path.
            if (id <= 0) return new JsonResult(new { ok = false, error = "id inválido" });
            var userId = HttpContext.User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.NameIdentifier)?.Value;
            if (string.IsNullOrWhiteSpace(userId))
                return new JsonResult(new { ok = false, error = "Sesión sin usuario" });
            string? asignado;
            // Only an explicit true selects the automatic path; null, false or a missing body all
            // take the manual path.
            if (req?.Automatica == true)
            {
                // The rules engine is called with includesPredefinidas set to true, and its return
                // value becomes the reported assignee.
                asignado = await HttpContext.RequestServices
                    .GetRequiredService<IHelpDeskRutasService>()
                    .AplicarAutoAsignacionAsync(id, includesPredefinidas: true);
            }
            else
            {
                // The manual path passes the acting user together with the target user and team,
                // either of which may be null.
                asignado = await HttpContext.RequestServices
                    .GetRequiredService<IHelpDeskRutasService>()
                    .AsignarManualAsync(id, userId!, req?.UsuarioSoporte, req?.IdEquipo);
            }
            // ok is always true once either service returns; asignado carries the outcome and may
            // be null.
            return new JsonResult(new { ok = true, asignado });
        }

        // ── Plantillas de respuesta ────────────────────────────────────

        /// <summary>Lista las plantillas activas, opcionalmente por categoría.</summary>
        [HttpGet("api/plantillas")]
        public async Task<IActionResult> ApiPlantillas([FromQuery] string? categoria)
        {
            // A null categoria is forwarded unchanged to the listing service.
            var items = await HttpContext.RequestServices
                .GetRequiredService<IHelpDeskCatalogosService>()
                .ListarPlantillasAsync(categoria);
            // claves en camelCase para el cliente
            return Json(items.Select(i => new
            {
                idPlantilla = i.IdPlantilla,
                titulo      = i.Titulo,
                contenido   = i.Contenido,
                tipoMime    = i.TipoMime,
                categoria   = i.Categoria
            }));
        }

        // ── Datos para los formularios (todas las listas activas) ───────

        [HttpGet("api/categorias")]
        public async Task<IActionResult> ApiCategorias()
            => Json(await HttpContext.RequestServices
                .GetRequiredService<IHelpDeskCatalogosService>()
                .ListarCategoriasAsync());

        /// <summary>
        /// Tags are listed with no filter, through the same catalogue service as categories.
        /// </summary>
        [HttpGet("api/tags")]
        public async Task<IActionResult> ApiTags()
            => Json(await HttpContext.RequestServices
                .GetRequiredService<IHelpDeskCatalogosService>()
                .ListarTagsAsync());

        // ── Clasificación CRM ───────────────────────────────────

        [HttpGet("api/ticket/{id:int}/clasificacion")]
        public async Task<IActionResult> ApiGetClasificacion(int id)
        {
            // An invalid id gets an empty 400 response rather than the JSON error body used by the
            // write endpoints.
            if (id <= 0) return BadRequest();
            // The classification object is serialized exactly as the service returns it.
            return Json(await _extras.ObtenerClasificacionAsync(id));
        }

        /// <summary>
        /// Saving classification requires an antiforgery token.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/clasificacion")]
        [ValidateAntiForgeryToken]
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        public async Task<IActionResult> ApiSaveClasificacion(int id, [FromBody] SynoBex.Modulos.Soporte.Modelos.GuardarClasificacionRequest req)
        {
            // A missing or unreadable body binds to null and gets a 400 with a JSON error.
            if (id <= 0 || req is null) return BadRequest(new { ok = false, error = "Petición inválida" });
            // The tuple's element names become the JSON keys ok and msg.
            var (ok, msg) = await _extras.GuardarClasificacionAsync(id, req);
            return new JsonResult(new { ok, msg });
        }

        // ── Póliza activa por cliente ───────────────────────────

        [HttpGet("api/ticket/{id:int}/poliza")]
        public async Task<IActionResult> ApiPolizaCliente(int id)
        {
            // The route carries the ticket id, not a client id, and the service is called with
            // that ticket id.
            if (id <= 0) return BadRequest();
            // The active policy is returned as JSON exactly as the service provides it.
            return Json(await _polizaLic.ObtenerPolizaClienteAsync(id));
        }

        // ── Licencias del ticket: clientes + prospectos ─

        [HttpGet("api/ticket/{id:int}/licencias-cliente")]
        public async Task<IActionResult> ApiLicenciasCliente(int id)
        {
            // Licences are looked up by ticket id; the route name suggests this covers the
            // ticket's client or prospect.
            if (id <= 0) return BadRequest();
            return Json(await _polizaLic.ObtenerLicenciasTicketAsync(id));
        }

        /// <summary>
        /// Prospect licences can also be read directly by prospect id, with no ticket involved.
        /// </summary>
        [HttpGet("api/prospecto/{idProspecto:int}/licencias")]
        public async Task<IActionResult> ApiLicenciasProspecto(int idProspecto)
        {
            // Non-positive prospect ids are rejected with an empty 400 before the service is
            // called.
            if (idProspecto <= 0) return BadRequest();
            // The licence list is serialized as the service returns it.
            return Json(await _polizaLic.ObtenerLicenciasProspectoAsync(idProspecto));
        }
    }
}
