/*
 * Serves the internal helpdesk as MVC pages and a JSON API under Crm/HelpDesk, for authenticated
 * users only. Each action checks its input, hands the work to one of the injected services (ticket
 * repository, catalogs, CSAT, attachments, links, time tracking, policy and licenses, extras,
 * summary, AI, the _lorlerel client lookup) and wraps the result in an anonymous object with an ok
 * flag. Write operations take the caller's name from Usuario() as author, while the time-tracking
 * calls take the numeric id from IdUsuario(). Ticket creation and status changes also start CSAT
 * and automation triggers without awaiting them. Many actions turn exceptions into a 500 carrying
 * the exception message, some input-related failures become 400, and AI or summary failures become
 * 503.
 */
using EnlaceComercialPro.Controllers.Crm;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Services.Crm.HelpDesk;
using EnlaceComercialPro.Services.Crm.HelpDesk.Adjuntos;
using EnlaceComercialPro.Services.Crm.HelpDesk.Catalogos;
using EnlaceComercialPro.Services.Crm.HelpDesk.Csat;
using EnlaceComercialPro.Services.Crm.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Services.Crm.HelpDesk.Tiempo;
using EnlaceComercialPro.Services.Crm.HelpDesk.Vinculos;

namespace EnlaceComercialPro.Controllers.Crm
{
    /// <summary>
    /// Mini-helpdesk interno.
    /// </summary>
    [Authorize]
    [Route("Crm/HelpDesk")]
    public class HelpDeskController : Controller
    {
        /// <summary>
        /// The services are held for the controller's lifetime and are only read after
        /// construction; each endpoint uses exactly one of them for its main work.
        /// </summary>
        private readonly ICrmDbContext _crmDb;
        private readonly IHelpDeskRepository _repo;
        private readonly ICatalogosService _cat;
        private readonly ICsatService _csat;
        private readonly IAdjuntosService _adj;
        private readonly IVinculosService _vin;
        private readonly ITiempoService _tiempo;
        private readonly IPolizaLicenciaService _polizaLic;
        private readonly IHelpDeskExtrasService _extras;
        private readonly EnlaceComercialPro.Services.Crm.HelpDesk.Resumen.IHelpDeskResumenService _resumen;
        private readonly EnlaceComercialPro.Services.Crm.HelpDesk.Ia.IHelpDeskIaService _ia;
        private readonly EnlaceComercialPro.Services.Crm.HelpDesk.ClientesLorlerel.IClientesLorlerelService _lorlerel;

        /// <summary>
        /// Every dependency comes from the DI container and is stored unchanged, with no null
        /// checks, so a missing registration fails at activation and not inside an action.
        /// </summary>
        public HelpDeskController(ICrmDbContext crmDb, IHelpDeskRepository repo, ICatalogosService cat, ICsatService csat, IAdjuntosService adj, IVinculosService vin, ITiempoService tiempo, IPolizaLicenciaService polizaLic, IHelpDeskExtrasService extras, EnlaceComercialPro.Services.Crm.HelpDesk.Resumen.IHelpDeskResumenService resumen, EnlaceComercialPro.Services.Crm.HelpDesk.Ia.IHelpDeskIaService ia, EnlaceComercialPro.Services.Crm.HelpDesk.ClientesLorlerel.IClientesLorlerelService lorlerel)
        {
            _crmDb = crmDb;
            _repo = repo;
            _cat = cat;
            _csat = csat;
            _adj = adj;
            _vin = vin;
            _tiempo = tiempo;
            _polizaLic = polizaLic;
            _extras = extras;
            _resumen = resumen;
            _ia = ia;
            _lorlerel = lorlerel;
        }

        /// <summary>
        /// Author name passed to the services; an anonymous or nameless identity is recorded as
        /// "Sistema".
        /// </summary>
        private string Usuario() => User.Identity?.Name ?? "Sistema";

        /// <summary>Id numérico del usuario: claim "UserId" o, si falta, uno estable derivado del nombre.</summary>
        private int IdUsuario()
        {
            // The claim must parse as an int and be strictly positive; a claim of "0", a negative
            // value or non-numeric text falls through to the name-derived id.
            if (int.TryParse(User.FindFirst("UserId")?.Value, out var idClaim) && idClaim > 0)
                return idClaim;
            // Without a usable claim the id is built from the identity name, or "system" if there
            // is none, so the same name always maps to the same id.
            var nombre = User.Identity?.Name ?? "system";
            int hash = 0;
            foreach (var ch in nombre)
                hash = (hash * 31 + ch) & int.MaxValue;
            // Puts derived ids in 1000000..1999999. "ab" gives 1000000 + 3105 = 1003105. Two names
            // with the same remainder share an id.
            return 1000000 + hash % 1000000;
        }

        /// <summary>Página principal del HelpDesk interno.</summary>
        [HttpGet("")]
        public async Task<IActionResult> Index()
        {
            // Layout values read by the shared views to set the page title and highlight the CRM
            // menu and helpdesk submenu; Detalle sets the same ones.
            ViewData["Title"] = "HelpDesk / Tickets";
            ViewData["MenuActivo"] = "CRM";
            ViewBag.SubMenu = "CrmHelpDesk";
            try
            {
                // The open-ticket count also works as a connectivity probe. If it throws, the
                // catch still renders the page and shows the error.
                ViewBag.TicketsAbiertos = await _repo.ContarAbiertosAsync();
                ViewBag.BdConectada = true;
                ViewBag.BdNombre = _crmDb.DatabaseName;
            }
            catch (Exception ex)
            {
                ViewBag.BdConectada = false;
                ViewBag.ErrorBd = ex.Message;
                // The database name is set in both branches so the view can show which database
                // failed.
                ViewBag.BdNombre = _crmDb.DatabaseName;
            }
            return View();
        }

        /// <summary>Detalle de un ticket (hilo + acciones).</summary>
        [HttpGet("detalle/{id:int}")]
        public async Task<IActionResult> Detalle(int id)
        {
            ViewData["Title"] = $"Ticket #{id}";
            ViewData["MenuActivo"] = "CRM";
            ViewBag.SubMenu = "CrmHelpDesk";
            // A missing ticket gives a plain 404 instead of an empty view.
            var d = await _repo.GetDetalleAsync(id);
            if (d == null) return NotFound();
            return View(d);
        }

        // ---------- API ----------
        [HttpGet("api/listar")]
        public async Task<IActionResult> ApiListar([FromQuery] string? estado, [FromQuery] string? prioridad, [FromQuery] string? asignado, [FromQuery] string? q, [FromQuery] int limite = 100)
        {
            try
            {
                // Null query values are passed through as "no filter". limite defaults to 100 and
                // is handed to the repository unchecked.
                var filtro = new TicketListFilter { Estado = estado, Prioridad = prioridad, AsignadoA = asignado, Texto = q, Limite = limite };
                var lista = await _repo.ListarAsync(filtro);
                // total is the size of the returned list, so it is capped by limite and is not the
                // full count of matching tickets.
                return Ok(new { ok = true, total = lista.Count, items = lista });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        /// <summary>
        /// The automation engine is an optional [FromServices] parameter; when it resolves to null,
        /// the ticket is still created and no trigger runs.
        /// </summary>
        [HttpPost("api/crear")]
        public async Task<IActionResult> ApiCrear([FromBody] CrearTicketRequest req, [FromServices] EnlaceComercialPro.Services.Crm.Automatizacion.IAutomationEngineService? engine = null)
        {
            // Rejects a missing body, a non-positive prospect id or a blank title before touching
            // the repository.
            if (req == null || req.IdProspecto <= 0 || string.IsNullOrWhiteSpace(req.Titulo))
                return BadRequest(new { ok = false, mensaje = "Prospecto y título son obligatorios." });
            try
            {
                int id = await _repo.CrearTicketAsync(req, Usuario());
                if (engine != null)
                {
                    // Trigger context for TICKET_NUEVO. Nullable request fields become empty
                    // strings so rules always find a string, and the ticket id appears both as
                    // idTicket and as entidadId.
                    var ctxCreado = new Dictionary<string, object?>
                    {
                        ["idTicket"] = id,
                        ["idProspecto"] = req.IdProspecto,
                        ["titulo"] = req.Titulo,
                        ["prioridad"] = req.Prioridad ?? "",
                        ["producto"] = req.Producto ?? "",
                        ["zona"] = req.Zona ?? "",
                        ["asignadoA"] = req.AsignadoA ?? "",
                        ["entidadTipo"] = "Ticket",
                        ["entidadId"] = id
                    };
                    // Not awaited: the 200 goes out without waiting for rule evaluation, and
                    // exceptions from that task are not caught by this try.
                    _ = engine.EvaluarTriggerAsync("TICKET_NUEVO", ctxCreado);
                }
                return Ok(new { ok = true, idTicket = id });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        /// <summary>
        /// A blank body is rejected. Otherwise the repository's boolean is returned with a 200 even
        /// when it is false.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/mensaje")]
        public async Task<IActionResult> ApiMensaje(int id, [FromBody] NuevoMensajeRequest req)
        {
            if (req == null || string.IsNullOrWhiteSpace(req.Cuerpo))
                return BadRequest(new { ok = false, mensaje = "Mensaje vacío." });
            try
            {
                bool ok = await _repo.AgregarMensajeAsync(id, req, Usuario());
                return Ok(new { ok });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        /// <summary>
        /// CSAT trigger and automation engine are both optional injected services; the status
        /// change still happens when either is unavailable.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/estado")]
        public async Task<IActionResult> ApiEstado(int id, [FromBody] CambioEstadoRequest req, [FromServices] EnlaceComercialPro.Services.Crm.HelpDesk.Csat.ICsatTriggerService? csatTrigger = null, [FromServices] EnlaceComercialPro.Services.Crm.Automatizacion.IAutomationEngineService? engine = null)
        {
            // Only a non-blank status is checked here; whether the value is a known status is left
            // to the repository.
            if (req == null || string.IsNullOrWhiteSpace(req.Estado))
                return BadRequest(new { ok = false, mensaje = "Estado requerido." });
            try
            {
                // The previous status is read before the change so the automation trigger gets
                // both ends of the transition; an unknown ticket gives an empty previous status.
                var detAntes = await _repo.GetDetalleAsync(id);
                var estadoAnterior = detAntes?.Ticket?.Estado ?? "";
                bool ok = await _repo.CambiarEstadoAsync(id, req.Estado, Usuario());
                // Trigger decisions compare against the trimmed upper-case request value, not
                // against what the repository stored. For example " resuelto " becomes "RESUELTO".
                var estadoNuevo = req.Estado.Trim().ToUpperInvariant();
                // Disparar CSAT automático si el ticket pasa a cerrado/resuelto.
                if (ok && csatTrigger != null && (estadoNuevo == "CERRADO" || estadoNuevo == "RESUELTO" || estadoNuevo == "CANCELADO"))
                    _ = csatTrigger.EnviarEncuestaAlCerrarAsync(id);
                // Disparar trigger del motor de automatizaciones.
                if (ok && engine != null)
                {
                    // Minimal context: triggers get only the ticket id and entity type. The status
                    // pair is passed as separate arguments.
                    var ctx = new Dictionary<string, object?>
                    {
                        ["idTicket"] = id,
                        ["entidadTipo"] = "Ticket",
                        ["entidadId"] = id
                    };
                    // TICKET_ESTADO_CAMBIADO fires on every successful change. TICKET_CERRADO also
                    // fires for CERRADO or RESUELTO but not for CANCELADO, while the CSAT survey
                    // above goes out for all three.
                    _ = engine.EvaluarTriggerAsync("TICKET_ESTADO_CAMBIADO", ctx, estadoAnterior, estadoNuevo);
                    if (estadoNuevo == "CERRADO" || estadoNuevo == "RESUELTO")
                        _ = engine.EvaluarTriggerAsync("TICKET_CERRADO", ctx);
                }
                return Ok(new { ok });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        /// <summary>
        /// Generates a CSAT invitation token for the ticket's prospect email and returns it with a
        /// link; a missing ticket gives 404.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/csat/invitar")]
        public async Task<IActionResult> ApiCsatInvitar(int id)
        {
            try
            {
                var d = await _repo.GetDetalleAsync(id);
                if (d == null) return NotFound(new { ok = false });
                var token = await _csat.GenerarInvitacionAsync(id, d.Ticket.ProspectoEmail);
                // ActionLink builds an absolute URL to the Encuesta action on the Csat controller.
                // When no route matches it returns null, and the relative path is used instead.
                var url = Url.ActionLink("Encuesta", "Csat", new { token }) ?? ($"/Crm/Csat/{token}");
                return Ok(new { ok = true, token, url });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        /// <summary>
        /// Returns whatever invitation the CSAT service holds for the ticket inside a 200; the
        /// invitation may be null if none was sent.
        /// </summary>
        [HttpGet("api/ticket/{id:int}/csat")]
        public async Task<IActionResult> ApiCsatEstado(int id)
        {
            try
            {
                var inv = await _csat.ObtenerPorTicketAsync(id);
                return Ok(new { ok = true, invitacion = inv });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        /// <summary>
        /// Support level is accepted only in the closed range 1..4; 0 or 5 give 400 before any
        /// repository call.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/nivel")]
        public async Task<IActionResult> ApiNivel(int id, [FromBody] CambioNivelReq req)
        {
            if (req == null || req.Nivel < 1 || req.Nivel > 4)
                return BadRequest(new { ok = false, mensaje = "Nivel debe ser 1, 2, 3 o 4." });
            try
            {
                bool ok = await _repo.CambiarNivelAsync(id, req.Nivel, Usuario());
                return Ok(new { ok });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        /// <summary>
        /// The optional category goes to the catalog service as is, so null is passed when the
        /// query value is absent.
        /// </summary>
        [HttpGet("api/plantillas")]
        public async Task<IActionResult> ApiPlantillas([FromQuery] string? categoria)
        {
            try
            {
                var lista = await _cat.ListarPlantillasAsync(categoria);
                return Ok(new { ok = true, items = lista });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        /// <summary>
        /// Read-only catalog listing; failures become 500 with the message.
        /// </summary>
        [HttpGet("api/categorias")]
        public async Task<IActionResult> ApiCategorias()
        {
            try
            {
                var lista = await _cat.ListarCategoriasAsync();
                return Ok(new { ok = true, items = lista });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        /// <summary>
        /// Read-only tag listing, same envelope as the other catalog endpoints.
        /// </summary>
        [HttpGet("api/tags")]
        public async Task<IActionResult> ApiTags()
        {
            try
            {
                var lista = await _cat.ListarTagsAsync();
                return Ok(new { ok = true, items = lista });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        /// <summary>
        /// A ticket with no classification still gives 200, with whatever the catalog service
        /// returns.
        /// </summary>
        [HttpGet("api/ticket/{id:int}/clasificacion")]
        public async Task<IActionResult> ApiGetClasificacion(int id)
        {
            try
            {
                var c = await _cat.GetClasificacionAsync(id);
                return Ok(new { ok = true, clasificacion = c });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        /// <summary>
        /// Only a null body is rejected here; field-level rules belong to the catalog service.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/clasificacion")]
        public async Task<IActionResult> ApiSaveClasificacion(int id, [FromBody] GuardarClasificacionRequest req)
        {
            if (req == null) return BadRequest(new { ok = false, mensaje = "Body inválido" });
            try
            {
                await _cat.GuardarClasificacionAsync(id, req);
                return Ok(new { ok = true });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        // ---------- Póliza y Licencias del cliente vinculado ----------
        [HttpGet("api/ticket/{id:int}/poliza")]
        public async Task<IActionResult> ApiPolizaCliente(int id)
        {
            try
            {
                // Looks up the active policy of the client linked to the ticket. The policy may be
                // null and is returned with ok true either way.
                var p = await _polizaLic.ObtenerPolizaActivaPorTicketAsync(id);
                return Ok(new { ok = true, poliza = p });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        [HttpGet("api/ticket/{id:int}/licencias-cliente")]
        public async Task<IActionResult> ApiLicenciasCliente(int id)
        {
            try
            {
                // Licenses of the client linked to the ticket, fetched by ticket id.
                var lic = await _polizaLic.ListarLicenciasPorTicketAsync(id);
                return Ok(new { ok = true, items = lic });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        // ---------- Cronómetro de tiempo ----------
        [HttpGet("api/tiempo/tipos")]
        public async Task<IActionResult> ApiTiempoTipos()
        {
            try
            {
                // Activity types offered by the time-tracking service for timers and manual
                // entries.
                var lista = await _tiempo.ListarTiposAsync();
                return Ok(new { ok = true, items = lista });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        [HttpGet("api/ticket/{id:int}/tiempo")]
        public async Task<IActionResult> ApiTiempoListar(int id)
        {
            try
            {
                // The service returns the log entries together with their total, and both are sent
                // as they came.
                var (items, total) = await _tiempo.ListarPorTicketAsync(id);
                return Ok(new { ok = true, items, total });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        [HttpPost("api/ticket/{id:int}/tiempo/iniciar")]
        public async Task<IActionResult> ApiTiempoIniciar(int id, [FromBody] IniciarCronometroRequest req)
        {
            try
            {
                // Opens a timer for the current numeric user id. A missing body or type falls back
                // to "TELEFONO" and a null description.
                int idLog = await _tiempo.IniciarAsync(id, IdUsuario(), req?.Tipo ?? "TELEFONO", req?.Descripcion);
                return Ok(new { ok = true, idLog });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        [HttpPost("api/ticket/{id:int}/tiempo/detener")]
        public async Task<IActionResult> ApiTiempoDetener(int id)
        {
            try
            {
                // Stops the caller's timer on this ticket; the body carries no log id, so the
                // service finds it from the ticket and user.
                bool ok = await _tiempo.DetenerAsync(id, IdUsuario());
                return Ok(new { ok });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        [HttpPost("api/ticket/{id:int}/tiempo/manual")]
        public async Task<IActionResult> ApiTiempoManual(int id, [FromBody] TiempoManualRequest req)
        {
            // Manual entries need a positive minute count. Failures in the service below are
            // reported as 400 rather than 500.
            if (req == null || req.Minutos <= 0) return BadRequest(new { ok = false, mensaje = "Minutos requerido." });
            try
            {
                int idLog = await _tiempo.RegistrarManualAsync(id, IdUsuario(), req);
                return Ok(new { ok = true, idLog });
            }
            catch (Exception ex) { return BadRequest(new { ok = false, mensaje = ex.Message }); }
        }

        // ---------- Adjuntos ----------
        [HttpGet("api/ticket/{id:int}/adjuntos")]
        public async Task<IActionResult> ApiAdjuntosListar(int id)
        {
            try
            {
                // Lists attachment metadata for the ticket; the files themselves are served by
                // AdjuntoDescargar.
                var lista = await _adj.ListarPorTicketAsync(id);
                return Ok(new { ok = true, items = lista });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        /// <summary>
        /// The attribute raises the request body limit for this action to 30,000,000 bytes; larger
        /// uploads are refused before the action runs.
        /// </summary>
        [HttpPost("api/ticket/{id:int}/adjuntos")]
        [RequestSizeLimit(30_000_000)]
        public async Task<IActionResult> ApiAdjuntosSubir(int id, [FromForm] IFormFile? archivo)
        {
            // A missing form field and a zero-length file are both treated as "no file".
            if (archivo == null || archivo.Length == 0)
                return BadRequest(new { ok = false, mensaje = "Sin archivo." });
            try
            {
                // The stream is disposed when the action ends, after GuardarAsync has finished
                // with it. A null second argument and a default content type are passed when the
                // client sends none.
                using var stream = archivo.OpenReadStream();
                int idAdj = await _adj.GuardarAsync(id, null, archivo.FileName, archivo.ContentType ?? "application/octet-stream", stream, Usuario());
                return Ok(new { ok = true, idAdjunto = idAdj });
            }
            catch (Exception ex) { return BadRequest(new { ok = false, mensaje = ex.Message }); }
        }

        /// <summary>
        /// Not under api/ and without a try: service exceptions propagate, and an unknown id gives
        /// a plain 404.
        /// </summary>
        [HttpGet("adjuntos/{idAdjunto:int}/descargar")]
        public async Task<IActionResult> AdjuntoDescargar(int idAdjunto)
        {
            var pair = await _adj.ObtenerParaDescargaAsync(idAdjunto);
            if (pair == null) return NotFound();
            // The service returns a nullable pair of disk path and metadata. PhysicalFile streams
            // from that path and sends the stored original name as the download file name.
            var (path, meta) = pair.Value;
            return PhysicalFile(path, meta.ContentType, meta.NombreOriginal);
        }

        // ---------- Vínculos ----------
        [HttpGet("api/ticket/{id:int}/vinculos")]
        public async Task<IActionResult> ApiVinculosListar(int id)
        {
            try
            {
                // Lists the links this ticket has with other tickets.
                var lista = await _vin.ListarPorTicketAsync(id);
                return Ok(new { ok = true, items = lista });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        [HttpPost("api/ticket/{id:int}/vinculos")]
        public async Task<IActionResult> ApiVincular(int id, [FromBody] CrearVinculoRequest req)
        {
            // The target ticket id must be positive. Link type is passed unchecked, and service
            // errors such as an invalid pair come back as 400.
            if (req == null || req.IdTicketOtro <= 0) return BadRequest(new { ok = false, mensaje = "Ticket destino requerido." });
            try
            {
                int idVin = await _vin.CrearAsync(id, req.IdTicketOtro, req.Tipo, Usuario());
                return Ok(new { ok = true, idVinculo = idVin });
            }
            catch (Exception ex) { return BadRequest(new { ok = false, mensaje = ex.Message }); }
        }

        [HttpDelete("api/vinculos/{idVinculo:int}")]
        public async Task<IActionResult> ApiVinculoEliminar(int idVinculo)
        {
            try
            {
                // Deletes by link id alone, not by ticket, and returns the service's boolean in a
                // 200.
                bool ok = await _vin.EliminarAsync(idVinculo);
                return Ok(new { ok });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
        }

        [HttpGet("api/prospectos")]
        public async Task<IActionResult> ApiProspectos([FromQuery] string? q, [FromQuery] int limite = 25)
        {
            try
            {
                // Prospect search for the ticket form. q may be null, and limite defaults to 25.
                var lista = await _repo.BuscarProspectosAsync(q, limite);
                return Ok(new { ok = true, items = lista });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        // ---------- Plantillas ----------
        [HttpPost("api/plantillas")]
        public async Task<IActionResult> GuardarPlantilla([FromBody] HelpDeskPlantillaDto p)
        {
            // Name and body are required. The extras-service endpoints from here on, except Merge
            // and Split, have no try, so their exceptions reach the pipeline's error handling
            // instead of becoming a JSON 500.
            if (p == null || string.IsNullOrWhiteSpace(p.Nombre) || string.IsNullOrWhiteSpace(p.Cuerpo))
                return BadRequest(new { ok = false, mensaje = "Nombre y cuerpo son obligatorios." });
            int id = await _extras.GuardarPlantillaAsync(p, Usuario());
            return Json(new { ok = true, idPlantilla = id });
        }

        [HttpDelete("api/plantillas/{id:int}")]
        public async Task<IActionResult> EliminarPlantilla(int id)
        {
            // Responds ok true without checking whether the template existed.
            await _extras.EliminarPlantillaAsync(id);
            return Json(new { ok = true });
        }

        [HttpGet("api/recientes")]
        public async Task<IActionResult> Recientes([FromQuery] int top = 8)
        {
            // top defaults to 8 and is forwarded unchecked.
            var lista = await _extras.RecientesAsync(top);
            return Json(new { ok = true, items = lista });
        }

        // ---------- Reporte de tiempo por agente ----------
        [HttpGet("api/reportes/tiempo-agente")]
        public async Task<IActionResult> ReporteTiempoAgente([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
        {
            // With no range given, the report covers the last 30 days up to tomorrow in server
            // local time. On the 10th at noon that is noon on the 11th of the month before to noon
            // on the 11th, so today's entries fall inside.
            var d = desde ?? DateTime.Now.AddDays(-30);
            var h = hasta ?? DateTime.Now.AddDays(1);
            var lista = await _extras.ReporteTiempoAgenteAsync(d, h);
            // The range actually used is echoed back so the client can show defaults it did not
            // send.
            return Json(new { ok = true, desde = d, hasta = h, items = lista });
        }

        // ---------- Equipos y Skills ----------
        [HttpGet("api/equipos")]
        public async Task<IActionResult> Equipos()
        {
            // Team catalog used when assigning a team; read-only.
            var lista = await _extras.ListarEquiposAsync();
            return Json(new { ok = true, items = lista });
        }

        [HttpGet("api/skills")]
        public async Task<IActionResult> Skills()
        {
            // Skills catalog, read-only, same shape as the team list.
            var lista = await _extras.ListarSkillsAsync();
            return Json(new { ok = true, items = lista });
        }

        [HttpPost("api/ticket/{id:int}/equipo")]
        public async Task<IActionResult> AsignarEquipo(int id, [FromBody] AsignarEquipoReq req)
        {
            // The body goes to the service as is; a null body is not rejected here.
            await _extras.AsignarEquipoAsync(id, req);
            return Json(new { ok = true });
        }

        // ---------- Tickets similares ----------
        [HttpGet("api/tickets/similares")]
        public async Task<IActionResult> TicketsSimilares(
            [FromQuery] int? idTicket = null,
            [FromQuery] int? idProspecto = null,
            [FromQuery] string? titulo = null,
            [FromQuery] int limit = 5)
        {
            // Every filter is optional and forwarded unchanged, so matching ticket, prospect or
            // title is decided by the extras service. limit defaults to 5.
            var lista = await _extras.SimilaresAsync(idTicket, idProspecto, titulo, limit);
            return Json(new { ok = true, items = lista });
        }

        // ---------- Merge / Split ----------
        [HttpPost("api/ticket/{id:int}/merge")]
        public async Task<IActionResult> Merge(int id, [FromBody] MergeTicketReq req)
        {
            // Blocks merging a ticket into itself and any non-positive destination before the
            // service runs.
            if (req == null || req.IdTicketDestino <= 0 || req.IdTicketDestino == id)
                return BadRequest(new { ok = false, mensaje = "Destino inválido." });
            try
            {
                await _extras.MergeAsync(id, req, Usuario());
                // Echoes the destination id so the client can navigate to the surviving ticket.
                return Json(new { ok = true, mergeadoEn = req.IdTicketDestino });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        [HttpPost("api/ticket/{id:int}/split")]
        public async Task<IActionResult> Split(int id, [FromBody] SplitTicketReq req)
        {
            // The new ticket needs a title. Only ArgumentException from the service becomes 400;
            // other exceptions propagate.
            if (req == null || string.IsNullOrWhiteSpace(req.TituloNuevo))
                return BadRequest(new { ok = false, mensaje = "Título del nuevo ticket es obligatorio." });
            try
            {
                int nuevo = await _extras.SplitAsync(id, req, Usuario());
                return Json(new { ok = true, nuevoId = nuevo });
            }
            catch (ArgumentException aex)
            {
                return BadRequest(new { ok = false, mensaje = aex.Message });
            }
        }

        // ---------- Bandeja de sugerencias IA de merge ----------
        [HttpGet("sugerencias-merge")]
        public IActionResult SugerenciasMergeView() => View("SugerenciasMerge");

        /// <summary>
        /// These parameters have no binding attributes; as simple types they bind from route or
        /// query. The year defaults to the current local year, mes stays null when absent, and a
        /// group is suggested with at least 2 tickets and score 50 by default.
        /// </summary>
        [HttpGet("api/sugerencias-merge")]
        public async Task<IActionResult> SugerenciasMergeApi(
            int? año = null,
            int? mes = null,
            int? idProspecto = null,
            int minTickets = 2,
            int minScore = 50)
        {
            var year = año ?? DateTime.Now.Year;
            var grupos = await _extras.SugerenciasMergeAsync(year, mes, idProspecto, minTickets, minScore);
            return Json(new { ok = true, items = grupos });
        }

        // ---------- Timeline consolidado ----------
        [HttpGet("api/ticket/{id:int}/timeline-consolidado")]
        public async Task<IActionResult> TimelineConsolidado(int id)
        {
            // Builds the ticket's consolidated timeline in the extras service and returns it as
            // items.
            var panel = await _extras.TimelineConsolidadoAsync(id);
            return Json(new { ok = true, items = panel });
        }

        [HttpPost("api/ticket/{id:int}/enviar-resumen")]
        public async Task<IActionResult> EnviarResumen(int id, [FromBody] EnviarResumenReq req)
        {
            // A missing body becomes a default request object. A false result from the summary
            // service is reported as 503 with its message.
            var (ok, msg) = await _resumen.EnviarAsync(id, req ?? new(), Usuario());
            if (!ok) return StatusCode(503, new { ok = false, mensaje = msg });
            return Json(new { ok = true });
        }

        /// <summary>
        /// Request body for ApiNivel; the 1..4 range is enforced there, not in this class.
        /// </summary>
        public class CambioNivelReq
        {
            public int Nivel { get; set; }
        }

        // ----- Clientes de LORLEREL -----
        [HttpGet("api/clientes-lorlerel")]
        public async Task<IActionResult> BuscarClientesLorlerel([FromQuery] string? q, [FromQuery] int limite = 25)
        {
            try
            {
                // Client search through the _lorlerel service with the same q and limite pattern
                // as the prospect search.
                var lista = await _lorlerel.BuscarAsync(q, limite);
                return Json(new { ok = true, items = lista });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        [HttpPost("api/clientes-lorlerel/{be:int}/vincular")]
        public async Task<IActionResult> VincularCliente(int be)
        {
            try
            {
                // Creates or links a prospect from the numeric key be. ArgumentException becomes
                // 400 and any other failure 500.
                var idProspecto = await _lorlerel.VincularComoProspectoAsync(be, Usuario());
                return Json(new { ok = true, idProspecto });
            }
            catch (ArgumentException aex)
            {
                return BadRequest(new { ok = false, mensaje = aex.Message });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, mensaje = ex.Message });
            }
        }

        // ---------- IA clasificación + sugerencia de respuesta ----------
        [HttpPost("api/ticket/{id:int}/ia/clasificar")]
        public async Task<IActionResult> IaClasificar(int id)
        {
            try
            {
                // A null result covers both an unknown ticket and an empty AI answer, so the two
                // cannot be told apart from the 404.
                var clf = await _ia.ClasificarAsync(id);
                if (clf == null) return NotFound(new { ok = false, mensaje = "Ticket no encontrado o IA no respondió." });
                return Json(new { ok = true, clasificacion = clf });
            }
            catch (Exception ex)
            {
                // Any exception, including network or parsing errors from the AI service, is
                // reported as 503 with the message prefixed.
                return StatusCode(503, new { ok = false, mensaje = "IA no disponible: " + ex.Message });
            }
        }

        [HttpPost("api/ticket/{id:int}/ia/sugerir-respuesta")]
        public async Task<IActionResult> IaSugerirRespuesta(int id)
        {
            try
            {
                // Returns the suggested reply text without saving it; posting it as a message is a
                // separate call to ApiMensaje.
                var texto = await _ia.SugerirRespuestaAsync(id);
                if (texto == null) return NotFound(new { ok = false, mensaje = "Ticket no encontrado o IA no respondió." });
                return Json(new { ok = true, respuesta = texto });
            }
            catch (Exception ex)
            {
                // Same 503 mapping as classification, so clients can handle both AI endpoints the
                // same way.
                return StatusCode(503, new { ok = false, mensaje = "IA no disponible: " + ex.Message });
            }
        }
    }
}
