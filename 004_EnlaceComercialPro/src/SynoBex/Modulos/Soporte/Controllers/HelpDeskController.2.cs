/*
 * Serves the help desk screens and their JSON API: the ticket list and detail views, the ticket
 * heartbeat, listing, creation, replies, cancellation and deletion, the direct-charge and
 * internal-notice settings, quotes from tickets, similar, merged and split tickets, summaries,
 * client lookup and AI helpers. The constructor keeps the injected services in fields, and some
 * actions take extra services through [FromServices]. Most write actions pass the work to a
 * repository or service that returns an Ok flag with a Motivo, and map it to 200 or to 400 with {
 * ok, error }. Several actions build a SoporteConfiguracionService over the CRM context for each
 * request to read support settings. Ticket creation and replies start background tasks for mail
 * and automation that the response does not wait for.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.ClientesLorlerel;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Catalogos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Ia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Kb;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Resumen;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Vinculos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

public partial class HelpDeskController : Controller
{
    /// <summary>
    /// Each injected service goes into its own field; the actions use these fields, plus any
    /// service they request per call through [FromServices].
    /// </summary>
    public HelpDeskController(
        ICrmDbContext crmDb,
        IHelpDeskRepository repo,
        ICatalogosService cat,
        ICsatService csat,
        IAdjuntosService adj,
        IVinculosService vin,
        ITiempoService tiempo,
        IPolizaLicenciaService polizaLic,
        IHelpDeskExtrasService extras,
        IHelpDeskResumenService resumen,
        IHelpDeskIaService ia,
        IClientesLorlerelService lorlerel,
        IHelpDeskCatalogosAdminService catAdmin)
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
        _catAdmin = catAdmin;
    }

    /// <summary>
    /// Audit name passed to the repository and services; requests without an identity name are
    /// recorded as "sistema".
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "sistema";

    // Lo derivamos del claim ID_USUARIO cuando exista; si no, hash determinístico.
    private int IdUsuario()
    {
        // A positive ID_USUARIO claim wins; a missing, non-numeric, zero or negative claim falls
        // through to the hash below.
        if (int.TryParse(User.FindFirst("ID_USUARIO")?.Value, out var id) && id > 0) return id;
        var key = User.Identity?.Name ?? "sistema";
        unchecked
        {
            int hash = 0;
            // Because & binds looser than +, each step is (hash * 1291 + c) & 0x7fffffff, so the
            // sign bit is cleared and the hash stays non-negative while unchecked lets the
            // multiply wrap; for "ab": 97, then 97 * 1291 + 98 = 125325, giving 9,125,325.
            foreach (var c in key) hash = hash * 1291 + c & 0x7fffffff;
            // Fallback ids land in 9,000,000 to 17,999,999; the same name always maps to the same
            // id, but two names can collide.
            return 9_000_000 + (hash % 9_000_000);
        }
    }

    [HttpGet("api/ticket/{id:int}/kb-sugeridos")]
    public async Task<IActionResult> KbSugeridos(int id, [FromServices] IKbService kb)
    {
        // Ranks published KB products by word overlap with the ticket text and returns at most
        // five with their score, type, name, description and version.
        var ticket = await _repo.GetTicketAsync(id);
        if (ticket is null) return NotFound();
        var texto = (ticket.Asunto + " " + (ticket.Descripcion ?? "")).ToLowerInvariant();
        // Caps the text compared against every product at 1500 characters, which also bounds the
        // work done per candidate.
        if (texto.Length > 1500) texto = texto[..1500];
        // Only the first 200 published products are candidates; anything past that limit is never
        // scored.
        var (estado, productos) = await kb.ListAsync(null, null, null, "PUBLICADO", 200);
        var sugeridos = productos
            .Select(p =>
            {
                // Keys are joined along with values, so field names such as NOMBRE also count as
                // words in the overlap.
                var joined = string.Join(' ', p.Campos.Select(kv => kv.Key + " " + kv.Value)).ToLowerInvariant();
                // Products scoring below 0.10 are dropped, the rest sorted by descending score,
                // and the kept scores are rounded to three decimals.
                var score = TextSimilarity.WordJaccard(texto, joined);
                return new { producto = p, score };
            })
            .Where(x => x.score >= 0.10)
            .OrderByDescending(x => x.score)
            .Take(5)
            .Select(x => new
            {
                idProducto = x.producto.IdProducto,
                tipo = estado.Tipos.FirstOrDefault(t => t.IdTipoProducto == x.producto.IdTipoProducto)?.Nombre,
                nombre = x.producto.Campos.TryGetValue("NOMBRE", out var n) ? n : null,
                descripcion = x.producto.Campos.TryGetValue("DESCRIPCION", out var d) ? d : null,
                version = x.producto.Campos.TryGetValue("VERSION", out var v) ? v : null,
                score = Math.Round(x.score, 3)
            })
            .ToList();
        // An empty list is still a success, so the client can tell "no suggestions" apart from a
        // missing ticket (404).
        return Ok(new { ok = true, data = sugeridos });
    }

    [HttpGet("")]
    public async Task<IActionResult> Index()
    {
        // Fills the list screen's drop-downs: owners, current prospects only (no expired ones) and
        // technicians, plus the reserve-required flag.
        var dueños = await _repo.GetSoporteTecnicoUsuariosAsync();
        var prospectos = (await _repo.ListProspectosAsync(incluirNoVigentes: false)).ToList();
        var tecnicos = (await _repo.GetTecnicosAsync()).ToList();
        ViewBag.Dueños = dueños;
        ViewBag.Prospectos = prospectos;
        ViewBag.Tecnicos = tecnicos;
        // The config service is created over the CRM context for this request rather than
        // injected.
        var cfg = new SoporteConfiguracionService(_crmDb);
        ViewBag.SoporteReservarObligatorio = await cfg.CatalogoGenericoReservarObligatorioAsync();
        return View();
    }

    [HttpGet("detalle/{id:int}")]
    public async Task<IActionResult> Detalle(int id,
        [FromServices] IPlantillaCorreoService plantillas)
    {
        // A missing ticket returns 404 before any settings are read.
        var timeline = await _repo.GetTimelineAsync(id);
        if (timeline is null) return NotFound();
        var tecs = new SoporteConfiguracionService(_crmDb);
        // The four support flags are read one after another and exposed to the view along with the
        // ticket's architecture id and notice.
        var asignarAutoTec = await tecs.AsignarTecnicoAutomaticoAsync();
        var regProd = await tecs.RegistroProductosCuentaProspectoAsync();
        var reservarObligatorio = await tecs.CatalogoGenericoReservarObligatorioAsync();
        var arqLegacyOn = await tecs.UsoGestionArquitecturaLegacyAsync();
        // Priority label JSON is produced from the mail template service passed into this action.
        var peg = new PrioridadEtiquetaJsonService(plantillas);
        var etiquetasPrioridadJson = await peg.GetEtiquetasJsonAsync();
        ViewBag.AsignarTecnicoAutomatico = asignarAutoTec;
        ViewBag.RegistroProductosCuentaProspecto = regProd;
        ViewBag.SoporteReservarObligatorio = reservarObligatorio;
        ViewBag.UsoGestionArquitecturaLegacy = arqLegacyOn;
        ViewBag.PrioridadEtiquetasJson = etiquetasPrioridadJson;
        ViewBag.TicketArquitecturaId = timeline.Ticket.ArquitecturaId;
        ViewBag.TicketArquitecturaAviso = timeline.Ticket.ArquitecturaAviso;
        // Only the product type list is kept from this call; the product page itself is discarded,
        // so a small limit of 10 is enough.
        var (estadoCat, _) = await _cat.GetProductosDisponiblesAsync(null, null, null, "PUBLICADO", 10);
        ViewBag.TiposProducto = estadoCat.Tipos;
        return View(timeline);
    }

    // ─── API ────────────────────────────────────────────────────────────────────

    [HttpGet("api/ticket/{id:int}/latido")]
    public async Task<IActionResult> ApiLatido(int id)
    {
        // Polling heartbeat: the client compares these values with what it holds to decide whether
        // to reload, and shows who is writing.
        var timeline = await _repo.GetTimelineAsync(id);
        if (timeline is null) return NotFound();
        // The plugin version is sent in two fields, as an empty string when it is null.
        var versionEcp = SynoBex.Servicios.PluginEntryPoint.SynoBex_VERSION;
        var userName = User.Identity?.Name ?? "sistema";
        var escribiendoEn = await WhoIsWritingRegistry.GetWritersAsync(id, userName);
        // Both modification times carry the ticket's Modificado; the last message id is 0 when
        // there are no messages, because Max throws on an empty sequence.
        return Ok(new
        {
            lastTicketModificationTime  = timeline.Ticket.Modificado,
            lastMessageModificationTime = timeline.Ticket.Modificado,
            lastLogTicketIdModification = timeline.Mensajes.Count > 0
                ? timeline.Mensajes.Max(m => m.IdMensaje) : 0,
            escribiendoEn = escribiendoEn
                .Select(n => new { usuario = n, iniciales = IniciaDeNombre(n) })
                .ToList(),
            solicitadoDesdeECP = versionEcp ?? string.Empty,
            versionECP         = versionEcp ?? string.Empty,
            esActualizacionAlta = false,
            horarioOtorgarUpdate = string.Empty
        });
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> ApiListar(
        [FromQuery] string? estado, [FromQuery] string? prioridad,
        [FromQuery] string? asignado, [FromQuery] string? q,
        [FromQuery] int? nivel = null,
        [FromQuery] int limite = 100,
        [FromQuery] DateTime? desde = null,
        [FromQuery] DateTime? hasta = null)
    {
        // Visibility filters come from the current user's data scope and are passed on to the
        // query.
        var filtros = await HelpDeskDataScopeResolver.ResolveAsync(HttpContext.RequestServices, User);
        var empresaIds = await _repo.GetEmpresaIdsForUsuarioAsync(User);
        // A user tied to no company gets an empty successful list without querying tickets.
        if (empresaIds.Count == 0) return Ok(new { ok = true, data = Array.Empty<object>() });

        // limite defaults to 100 and is applied by the repository, before the closed-ticket filter
        // below, so the response can hold fewer rows.
        var tickets = await _repo.ListTicketsAsync(
            empresaIds, estado, prioridad, asignado, q, nivel, limite, desde, hasta, filtros);

        var cfg = new SoporteConfiguracionService(_crmDb);
        var dias = await cfg.DiasMaxDetallesCerradoAsync();
        // With dias = 30 the cutoff is midnight 30 days ago; a ticket in estado 4 modified before
        // that is hidden, one modified on or after it stays, and one with no Modificado always
        // stays; dias of 0 or less disables the filter.
        var fechaCorte = dias > 0 ? DateTime.Today.AddDays(-dias) : (DateTime?)null;
        var visiblesList = fechaCorte.HasValue
            ? tickets.Where(t => t.Ticket.Estado != 4 || !(t.Ticket.Modificado is DateTime m) || m >= fechaCorte.Value)
            : tickets;
        // Flat row for the grid; some values are sent under two keys (idResponsable and
        // responsableId, categoria and categoriaNombre), and empresa shows "Prospecto #id"
        // whenever the ticket has a prospect.
        var list = visiblesList.Select(t => new
        {
            idTicket        = t.Ticket.IdTicket,
            folio           = t.Ticket.Folio,
            titulo          = t.Ticket.Asunto,
            idEmpresa       = t.Ticket.IdEmpresa,
            empresa         = t.Ticket.IdProspecto.HasValue
                              ? $"Prospecto #{t.Ticket.IdProspecto}"
                              : t.Ticket.BeNombre,
            idResponsable   = t.Ticket.IdUsuarioRecibe,
            responsableId   = t.Ticket.IdUsuarioRecibe,
            responsableNombre = t.Ticket.NombreUsuarioRecibe,
            responsableIniciales = IniciaDeNombre(t.Ticket.NombreUsuarioRecibe ?? ""),
            tecnicoId       = t.Ticket.IdUsuarioTecnico,
            tecnicoNombre   = t.Ticket.NombreUsuarioTecnico,
            estado          = t.Ticket.Estado,
            estadoTexto     = t.Ticket.EstadoTexto,
            prioridad       = t.Ticket.Prioridad,
            prioridadTexto  = t.Ticket.PrioridadTexto,
            creado          = t.Ticket.Creado,
            modificado      = t.Ticket.Modificado,
            programado      = t.Ticket.Programado,
            provocoError    = t.Ticket.ProvocoError,
            listoParaPublicar = t.Ticket.ListoParaPublicar,
            nivel           = t.Ticket.Nivel,
            idTipoTicket    = t.Ticket.IdTipoTicket,
            tipoTicket      = t.Ticket.TipoTicket,
            productoTexto   = t.Ticket.ProductoTexto,
            nuevoCambio     = t.Ticket.NuevoCambio,
            categoria       = t.Ticket.Categoria?.Nombre,
            categoriaNombre = t.Ticket.Categoria?.Nombre,
            categoriaId     = t.Ticket.Categoria?.IdCategoria,
            observacionLog  = t.Ticket.ObservacionLog,
            beDatos         = t.Ticket.BeDatos,
            etiquetaId      = t.Ticket.Etiqueta?.IdEtiqueta,
            etiquetaNombre  = t.Ticket.Etiqueta?.Nombre,
            etiquetaColor   = t.Ticket.Etiqueta?.ColorHex,
            horasReales     = t.Ticket.HorasReales,
            minutosReales   = t.Ticket.MinutosReales,
            canalOrigen     = t.Ticket.CanalOrigen,
            productoVersion    = t.Ticket.ProductoVersion,
            productoVersionSql = t.Ticket.ProductoVersionSql,
            productoVersionNombre = t.Ticket.ProductoVersionNombre,
            productoVersionSqlNombre = t.Ticket.ProductoVersionSqlNombre,
            educacion       = t.Ticket.Educacion,
            maximumNumberOfReturns = t.Ticket.MaximoRegresos,
            prospectoColor  = t.Ticket.ProspectoColor,
            z               = t.Ticket.Z,
            x               = t.Ticket.X,
            hasMergedTicketInfo = t.Ticket.TicketFusionadoIds is { Length: > 0 },
            ticketFusionado    = t.Ticket.TicketFusionadoIds,
            versionLlave       = t.Ticket.VersionLlave
        });
        // The projection is lazy and runs while the response is serialized.
        return Ok(new { ok = true, data = list });
    }

    [HttpPost("api/crear")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ApiCrear([FromBody] CrearTicketRequest req,
        [FromServices] IAutomationEngineService? engine = null,
        [FromServices] IVinculosService? vinculos = null,
        [FromServices] IHelpDeskMailService? mail = null)
    {
        // The prospect rule is checked before anything is written, so a refused prospect creates
        // no ticket.
        var cfg = new SoporteConfiguracionService(_crmDb);
        if (req.IdProspecto is { } prosCfg && !await cfg.ProspectoPermitidoCrearTicketAsync(prosCfg))
            return BadRequest(new
            {
                ok = false,
                error = "No se pueden levantar tickets para este prospecto (configuración activa).",
            });

        // The creating user is always set on the server, replacing any value sent in the body.
        req.Usuario = Usuario();
        var r = await _repo.CreateTicketAsync(req);
        if (!r.Ok) return BadRequest(new { ok = false, error = r.Motivo });

        // When a generic K service code is configured, a hidden message records it and the ticket
        // is linked under "ENLACE"; the message call's result is not checked.
        var ck = await cfg.CodigoKServicioGenericoAsync();
        if (!string.IsNullOrWhiteSpace(ck))
        {
            var linea = $"K Servicios genérico — CodigoK (CRM): {ck}";
            await _repo.AddMensajeAsync(r.IdTicket, new NuevoMensajeRequest
            {
                IdUsuario = IdUsuario(),
                Mensaje   = linea,
                Visible   = false,
            });
            // The linking service is optional, and a linking failure is swallowed so the ticket
            // creation still reports success.
            if (vinculos is not null)
            {
                try
                {
                    await vinculos.VincularTicketAsync(r.IdTicket, "ENLACE", ck, null, Usuario());
                }
                catch
                {
                    /* seguimiento HDK en Soporte puede no existir o fallar la API; mensaje CRM ya guardado */
                }
            }
        }

        // Notificación CORREO al técnico asignado. Fire-and-forget: no bloquea la respuesta.
        if (mail is not null && r.IdTicket > 0 && !req.SinCorreo)
        {
            // The task is not awaited, so mail errors never reach the client; SinCorreo in the
            // request turns the notice off.
            _ = Task.Run(async () =>
            {
                try
                {
                    await mail.NotifyTicketTransitionAsync(r.IdTicket, "asignado", Usuario());
                }
                catch
                {
                    // Si falla el envío de correo, se ignora.
                }
            });
        }

        // CRM automation hook (OnCreated) — fire-and-forget
        if (engine is not null && r.IdTicket > 0)
        {
            // Raises an OnCreated automation event for table TICKET with a new RunId, no specific
            // automation and an empty change set.
            _ = Task.Run(async () =>
            {
                try
                {
                    // Passes default as the cancellation token, so the run is not tied to the
                    // request being aborted.
                    await engine.ExecuteAsync(
                        new SynoBex.Modulos.Crm.Modelos.Automatizacion.AutomationEvent
                        {
                            AutomationId = null, RunId = Guid.NewGuid(), Table = "TICKET",
                            RecordId = r.IdTicket, EventType = SynoBex.Modulos.Crm.Modelos.Automatizacion.AutomationEventType.OnCreated,
                            Changes  = new Dictionary<string, (string?, string?)>(),
                            User     = Usuario()
                        }, default);
                }
                catch { }
            });
        }

        // Only ticket type 3 resolves an architecture id from the request, and the warning is
        // always null here; the (int?) and (string?) casts give both branches the same anonymous
        // type so the conditional compiles.
        var arquitectura = req.IdTipoTicket == 3
            ? new { idArquitectura = ArquitecturaPlanificacionTicket.TryResolveArquitecturaIdFromCrearRequest(req), advertencia = (string?)null }
            : new { idArquitectura = (int?)null, advertencia = (string?)null };
        return Ok(new { ok = true, idTicket = r.IdTicket, folio = r.Folio, arquitectura.idArquitectura, arquitectura.advertencia });
    }

    [HttpPost("api/ticket/{id:int}/mensaje")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ApiMensaje(int id, [FromBody] NuevoMensajeRequest req,
        [FromServices] IHelpDeskMailService? mail = null)
    {
        // The author id always comes from the current user, replacing any value in the body.
        req.IdUsuario = IdUsuario();
        var r = await _repo.AddMensajeAsync(id, req);
        if (!r.Ok) return BadRequest(new { ok = false, error = r.Motivo });

        // CORREO al técnico cuando un cliente/externo responde. Fire-and-forget.
        if (mail is not null && req.Visible && !req.NoNotificarCorreo)
        {
            // Only visible messages trigger the "respuesta" mail, and NoNotificarCorreo suppresses
            // it; failures are ignored.
            _ = Task.Run(async () =>
            {
                try
                {
                    await mail.NotifyTicketTransitionAsync(id, "respuesta", User.Identity?.Name ?? "sistema");
                }
                catch { }
            });
        }
        return Ok(new { ok = true });
    }

    [HttpPost("api/ticket/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ApiEliminarTicket(int id)
    {
        // The whole deletion is left to the repository; its Motivo is returned as the error on
        // failure.
        var r = await _repo.EliminarTicketCompletoAsync(id);
        return r.Ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error = r.Motivo });
    }

    [HttpPost("api/ticket/{id:int}/cancelar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ApiCancelarTicket(int id, [FromBody] System.Text.Json.JsonElement body)
    {
        // The default reason is used when the body is not an object, has no string "motivo", or
        // holds only whitespace; otherwise the trimmed text is used.
        var motivo = "Cancelado por el usuario desde HelpDesk.";
        if (body.ValueKind == System.Text.Json.JsonValueKind.Object
            && body.TryGetProperty("motivo", out var mEl)
            && mEl.ValueKind == System.Text.Json.JsonValueKind.String)
        {
            var m = mEl.GetString();
            if (!string.IsNullOrWhiteSpace(m)) motivo = m.Trim();
        }
        // Cancellation is written through the same message path as replies, as a visible message
        // carrying Estado 7 and Prioridad 3.
        var req = new NuevoMensajeRequest
        {
            IdUsuario = IdUsuario(),
            Mensaje = motivo,
            Visible = true,
            Estado = 7,
            Prioridad = 3,
        };
        var r = await _repo.AddMensajeAsync(id, req);
        return r.Ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error = r.Motivo });
    }

    // ─── Config: Cobro directo (paridad legacy CobrarServicioDirectoSupport) ────

    [HttpGet("api/cobro-directo/config")]
    [Authorize(Policy = "Crm.HelpDeskAdmin")]
    public async Task<IActionResult> ApiCobroDirectoGet([FromServices] ICobroDirectoService svc)
    {
        // Returns the stored direct-charge settings as the service gives them; only HelpDeskAdmin
        // users can reach it.
        var cfg = await svc.GetAsync();
        return Ok(new { ok = true, data = cfg });
    }

    [HttpPost("api/cobro-directo/config")]
    [ValidateAntiForgeryToken]
    [Authorize(Policy = "Crm.HelpDeskAdmin")]
    public async Task<IActionResult> ApiCobroDirectoSet([FromBody] CobroDirectoConfig req,
        [FromServices] ICobroDirectoService svc)
    {
        // The service checks and saves the settings; a refusal returns its Motivo with 400.
        var r = await svc.SetAsync(req);
        return r.Ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error = r.Motivo });
    }

    [HttpGet("api/avisos-internos/config")]
    [Authorize(Policy = "Crm.HelpDeskAdmin")]
    public async Task<IActionResult> ApiAvisosInternosGet([FromServices] ICrmConfigService cfg)
    {
        // An unset key reads as false.
        bool av = await cfg.GetValorConfiguracionAsync<bool>(
            SynoBex.Modulos.Soporte.Servicios.HelpDesk.Tickets.ProductoPreventaSoporte.ConfigClaveAvisarTareaInterna, defaultValue: false);
        return Ok(new { ok = true, data = new { avisarAsuntoTareaInterna = av } });
    }

    /// <summary>
    /// Request body for saving the internal-task notice flag.
    /// </summary>
    public sealed class AvisosInternosReq
    {
        public bool AvisarAsuntoTareaInterna { get; set; }
    }

    [HttpPost("api/avisos-internos/config")]
    [ValidateAntiForgeryToken]
    [Authorize(Policy = "Crm.HelpDeskAdmin")]
    public async Task<IActionResult> ApiAvisosInternosSet([FromBody] AvisosInternosReq req, [FromServices] ICrmConfigService cfg)
    {
        // A login name is required because it is stored as the user who changed the setting.
        if (User.Identity?.Name is not { } login || string.IsNullOrWhiteSpace(login))
            return Unauthorized();
        bool av = req.AvisarAsuntoTareaInterna;
        try
        {
            // The flag is stored as the text "true" or "false" under the same key the GET reads.
            await cfg.AddOrUpdateConfiguracionAsync(
                SynoBex.Modulos.Soporte.Servicios.HelpDesk.Tickets.ProductoPreventaSoporte.ConfigClaveAvisarTareaInterna,
                av ? "true" : "false",
                login.Trim());
            return Ok(new { ok = true, avisarAsuntoTareaInterna = av });
        }
        catch (InvalidOperationException ex)
        {
            // Only InvalidOperationException becomes a 500 with its message; other exceptions
            // propagate.
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    // ─── ProspectoCotizacion: cotizar a partir de tickets seleccionados ─────────

    [HttpPost("api/cotizar-tickets")]
    [ValidateAntiForgeryToken]
    [Authorize(Policy = "Crm.HelpDeskWrite")]
    public async Task<IActionResult> CotizarTickets([FromBody] CotizarTicketsReq req)
    {
        // A null list of cancelled states is sent as an empty array; on success the new quote id
        // is returned.
        var r = await _extras.CotizarTicketsAsync(req.IdsTickets, req.IdsEstadosCancelados ?? Array.Empty<int>(), Usuario());
        return r.Ok
            ? Ok(new { ok = true, idProspectoCotizacion = r.IdProspectoCotizacion })
            : BadRequest(new { ok = false, error = r.Motivo });
    }

    [HttpGet("api/ticket/{id:int}/cotizaciones")]
    public async Task<IActionResult> CotizacionesDeTicket(int id)
    {
        // Non-positive ids are rejected before querying.
        if (id <= 0) return BadRequest(new { ok = false, error = "id inválido." });
        var lista = await _extras.ListCotizacionesPorTicketAsync(id);
        return Ok(new { ok = true, data = lista });
    }

    [HttpPost("api/cotizacion-vincular")]
    [ValidateAntiForgeryToken]
    [Authorize(Policy = "Crm.HelpDeskWrite")]
    public async Task<IActionResult> VincularCotizacion([FromBody] VincularCotizacionReq req,
        [FromServices] ICotizacionesRepository cotRepo)
    {
        // Validar cotización en base CRM (preflight antes del tx del helper)
        var cot = await cotRepo.GetAsync(req.IdProspectoCotizacion);
        // A missing quote returns 400 before the ticket helper runs.
        if (cot is null) return BadRequest(new { ok = false, error = "Cotización no existe en CRM." });

        // On success the response reports how many rows the helper moved.
        var r = await _extras.VincularCotizacionAAsync(
            req.IdProspectoCotizacion, req.IdTicket, req.IdsEstadosCancelados ?? Array.Empty<int>(), Usuario());
        return r.Ok
            ? Ok(new { ok = true, filasMovidas = r.FilasMovidas })
            : BadRequest(new { ok = false, error = r.Motivo });
    }

    // ─── Tickets similares / merge / split ──────────────────────────────────────

    [HttpGet("api/tickets/similares")]
    [Authorize(Policy = "Crm.HelpDeskWrite")]
    public async Task<IActionResult> TicketsSimilares(
        [FromQuery] int? idTicket = null, [FromQuery] int? idProspecto = null,
        [FromQuery] string? titulo = null, [FromQuery] int limit = 5)
    {
        // The similarity search is not scope-aware, so the results are filtered here by the user's
        // scope.
        var idUsuario = IdUsuario();
        var filtros = await HelpDeskDataScopeResolver.ResolveAsync(HttpContext.RequestServices, User);
        var sim = await _extras.FindSimilaresAsync(idTicket, idProspecto, titulo, limit);
        var filtrados = new List<Modelos.TicketSimilar>();
        foreach (var t in sim)
        {
            // Users allowed to see every ticket keep all results; others keep only tickets they
            // received or are the technician on, so id 42 keeps a match with IdUsuarioTecnico 42
            // and drops one owned by 7. The limit applies before this filter, so fewer than limit
            // may come back.
            if (filtros.PermitirVerTodosLosTickets) { filtrados.Add(t); continue; }
            if (t.IdUsuarioRecibe.HasValue && t.IdUsuarioRecibe.Value == idUsuario) { filtrados.Add(t); continue; }
            if (t.IdUsuarioTecnico.HasValue && t.IdUsuarioTecnico.Value == idUsuario) { filtrados.Add(t); continue; }
        }
        return Ok(new { ok = true, data = filtrados });
    }

    [HttpPost("api/ticket/{id:int}/merge")]
    [ValidateAntiForgeryToken]
    [Authorize(Policy = "Crm.HelpDeskWrite")]
    public async Task<IActionResult> Merge(int id, [FromBody] MergeTicketReq req)
    {
        // The route ticket and the body's IdOrigen must both be positive; any other checks are
        // left to the merge service.
        if (id <= 0 || req.IdOrigen <= 0)
            return BadRequest(new { ok = false, error = "IDs inválidos." });
        var r = await _extras.MergeTicketsAsync(id, req.IdOrigen, Usuario());
        return r.Ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error = r.Motivo });
    }

    [HttpPost("api/ticket/{id:int}/split")]
    [ValidateAntiForgeryToken]
    [Authorize(Policy = "Crm.HelpDeskWrite")]
    public async Task<IActionResult> Split(int id, [FromBody] SplitTicketReq req)
    {
        // A null or empty message list is rejected; NuevoAsunto goes through as sent, null
        // included.
        if (req.IdsMensajes is null || req.IdsMensajes.Length == 0)
            return BadRequest(new { ok = false, error = "Selecciona al menos un mensaje." });
        var r = await _extras.SplitTicketAsync(id, req.IdsMensajes, req.NuevoAsunto, Usuario());
        return r.Ok ? Ok(new { ok = true, idTicketNuevo = r.IdTicketNuevo }) : BadRequest(new { ok = false, error = r.Motivo });
    }

    // ─── Pantalla sugerencias merge ────────────────────────────────────────────

    [HttpGet("sugerencias-merge")]
    public IActionResult SugerenciasMergeView() => View();

    [HttpGet("api/sugerencias-merge")]
    [Authorize(Policy = "Crm.HelpDeskWrite")]
    public async Task<IActionResult> SugerenciasMergeApi(
        int? año = null, int? mes = null,
        int? idProspecto = null,
        int minTickets = 2, int minScore = 50)
    {
        // Groups need at least minTickets tickets (default 2) and a score of at least minScore
        // (default 50); year, month and prospect narrow the search when given.
        var grupos = await _extras.ListSugerenciasMergeAsync(año, mes, idProspecto, minTickets, minScore);
        return Ok(new { ok = true, data = grupos });
    }

    // ─── Timeline consolidado multi-canal ──────────────────────────────────────

    [HttpGet("api/ticket/{id:int}/timeline-consolidado")]
    public async Task<IActionResult> TimelineConsolidado(int id)
    {
        // Whatever the service returns, null included, is sent as data with ok true.
        var timeline = await _extras.GetTicketTimelineConsolidatedAsync(id);
        return Ok(new { ok = true, data = timeline });
    }

    [HttpPost("api/ticket/{id:int}/enviar-resumen")]
    [ValidateAntiForgeryToken]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> EnviarResumen(int id, [FromBody] EnviarResumenReq? req)
    {
        // The body may be absent, in which case both the subject override and the extra message
        // are null; the HeavyOpPolicy rate limit applies.
        var r = await _resumen.EnviarResumenAsync(id, req?.AsuntoOverride, req?.MensajeAdicional, Usuario());
        return r.Ok ? Ok(new { ok = true })
                    : BadRequest(new { ok = false, error = r.Motivo });
    }

    // ─── ClientesLorlerel ────────────────────────────────────────────────────────

    [HttpGet("api/clientes-lorlerel")]
    public async Task<IActionResult> BuscarClientesLorlerel(
        [FromQuery] string? q, [FromQuery] int limite = 25)
    {
        try
        {
            // limite defaults to 25; an InvalidOperationException from the lookup becomes 503 with
            // its message.
            var data = await _lorlerel.BuscarAsync(q, limite);
            return Ok(new { ok = true, data });
        }
        catch (InvalidOperationException ex)
        {
            return StatusCode(503, new { ok = false, error = ex.Message });
        }
    }

    [HttpPost("api/clientes-lorlerel/{be:int}/vincular")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> VincularCliente(int be)
    {
        var r = await _lorlerel.VincularAEmpresaAsync(be, Usuario());
        if (!r.Ok)
        {
            // The status is picked from the failure text: containing "ya está" gives 409, "no
            // existe" gives 404, anything else or null gives 400, so rewording those messages
            // changes the status code.
            var status = r.Motivo?.Contains("ya está") == true ? 409
                       : r.Motivo?.Contains("no existe") == true ? 404 : 400;
            return StatusCode(status, new { ok = false, error = r.Motivo ?? "No se pudo vincular." });
        }
        if (r.Cliente is null)
            return Ok(new { ok = true }); // creado pero Buscar no lo encontró — caso raro
        var c = r.Cliente;
        // Maps the client to the short field names the screen uses, with creado telling whether
        // the link created a new record.
        return Ok(new
        {
            ok      = true,
            creado  = r.Creado,
            cliente = new
            {
                be        = c.BeId,
                codigo    = c.Codigo,
                nombre    = c.RazonSocial,
                nif       = c.RfcONif,
                email     = c.Email,
                ciudad    = c.Ciudad,
                estado    = c.Estado,
                telefono1 = c.Telefono1,
                fechaTimbrado = c.FechaTimbrado,
            },
        });
    }

    // ─── IA Features ───────────────────────────────────────────────────────────

    [HttpPost("api/ticket/{id:int}/ia/clasificar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> IaClasificar(int id, [FromQuery] bool aplicar = false)
    {
        // Always returns 200; failure shows up as ok false with a motivo, and aplicar is forwarded
        // so the service can apply the suggestion.
        var (ok, sugerencia, motivo) = await _ia.ClasificarAsync(id, aplicar);
        return Ok(new { ok, sugerencia, motivo = motivo ?? "" });
    }

    [HttpPost("api/ticket/{id:int}/ia/sugerir-respuesta")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> IaSugerirRespuesta(int id)
    {
        // Same shape as classification: 200 with ok, the suggested text, and an empty motivo when
        // none is given.
        var (ok, texto, motivo) = await _ia.SugerirRespuestaAsync(id);
        return Ok(new { ok, texto, motivo = motivo ?? "" });
    }
}
