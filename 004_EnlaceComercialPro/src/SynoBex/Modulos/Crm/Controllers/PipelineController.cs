/*
 * Serves the CRM prospect pipeline as MVC pages and a JSON API. It covers the board and list
 * views, create and edit, stage changes, assignment, deletion, client linking, duplicate checks
 * and merges, scoring, routing rules, forecasts, bulk actions, AI analysis and file import. Almost
 * every action narrows its data the same way: a supervisor passes null as the owner filter and
 * sees everything, while any other user passes their own login name. Per-prospect actions first go
 * through PuedeVerAsync, which combines that ownership rule with the current-context check.
 * Notifications and automation triggers are started without being awaited, so the response never
 * waits on them.
 */
using EnlaceComercialPro.Services.Crm;
using System.Security.Claims;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using MiniExcelLibs;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Pipeline / Radar de prospectos. Kanban por estatus, cambio de etapa con historial,
/// importación desde Excel/CSV y scoring de leads.
/// </summary>
[Authorize(Policy = "Crm.Read")]
[RequiresPermission("CRM.Pipeline", "CRM.Empresas", "CRM.Contactos", "CRM.Actividades", "CRM.Cotizaciones")]
[ModuloActivo("MOD_CRM")]
[Route("Crm/Pipeline")]
public class PipelineController : Controller
{
    private readonly IPipelineRepository _repo;
    private readonly ILeadScoringService _scoring;
    private readonly ILeadRoutingService _routing;
    private readonly IForecastService _forecast;
    private readonly IPipelineAvanzadoService _avanzado;
    private readonly IAutomationEngineService _engine;
    private readonly INotificacionesService _notif;
    private readonly IVinculacionClienteService _vinculacion;

    /// <summary>Máximo de filas que se procesan en una importación.</summary>
    private const int IMPORT_MAX_FILAS = 5000;

    /// <summary>
    /// All eight collaborators come from dependency injection; a few actions receive extra services
    /// per call through FromServices instead.
    /// </summary>
    public PipelineController(IPipelineRepository repo, ILeadScoringService scoring,
        ILeadRoutingService routing, IForecastService forecast, IPipelineAvanzadoService avanzado,
        IAutomationEngineService engine, INotificacionesService notif, IVinculacionClienteService vinculacion)
    {
        _repo = repo; _scoring = scoring; _routing = routing; _forecast = forecast; _avanzado = avanzado;
        _engine = engine; _notif = notif; _vinculacion = vinculacion;
    }

    /// <summary>
    /// Yields an empty string instead of null for an identity without a name, so owner filters and
    /// comparisons always get a string.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "";
    /// <summary>
    /// Company key passed to the repository calls that are scoped per company: KPIs, listing,
    /// heartbeat, unassigned count and bulk actions.
    /// </summary>
    private string Emp() => HttpContext.EmpresaActual();

    /// <summary>
    /// Un supervisor o el dueño del prospecto pueden verlo, siempre que el prospecto pertenezca
    /// al contexto actual.
    /// </summary>
    private async Task<bool> PuedeVerAsync(int id)
    {
        // A supervisor skips the owner test, but both roles must still pass the context check. The
        // owner match ignores case, so "agent01" and "AGENT01" count as the same user. A prospect
        // with no owner fails for non-supervisors, because a null owner never equals the current
        // name.
        bool propio = User.EsSupervisor()
            || string.Equals(await _repo.DuenoDeAsync(id), Usuario(), StringComparison.OrdinalIgnoreCase);
        // The context check runs only when the ownership test passed, because && short-circuits.
        return propio && await HttpContext.PerteneceAlContextoActualAsync(id);
    }

    // ---------------------------------------------------------------- pantalla
    /// <summary>Vista /Crm/Pipeline: Kanban + tabla del pipeline, KPIs y filtros.</summary>
    [HttpGet("")]
    public async Task<IActionResult> Index()
    {
        ViewData["Title"] = "Pipeline";
        ViewBag.Modulo = "CRM";
        // Uses the same owner and company scope as the Kpis endpoint, so the first render matches
        // later refreshes.
        ViewBag.KpisIniciales = await _repo.KpisAsync(User.EsSupervisor() ? null : Usuario(), Emp()); // render inicial de los KPIs
        ViewBag.Probabilidades = await _forecast.GetProbabilidadesAsync(); // probabilidad por etapa (forecast)
        ViewBag.EsSupervisor = User.EsSupervisor(); // vista global vs vista 'mío'
        ViewBag.UsuarioActual = Usuario();
        var etapas = (await _repo.ListarEtapasKanbanAsync()).ToList();
        ViewBag.EtapasKanban = etapas;
        // Stages with an empty Estatus are skipped, and the rest are keyed by Estatus with their
        // SLA days. ToDictionary throws on a repeated Estatus, so stage codes must be unique; keys
        // are compared case-sensitively.
        ViewBag.SlaPorEstatus = etapas.Where(e => !string.IsNullOrEmpty(e.Estatus)).ToDictionary(e => e.Estatus!, e => e.SlaDias);
        return View();
    }

    /// <summary>Vista /Crm/Pipeline/leads: lista plana de prospectos / leads (mismo radar, formato tabla).</summary>
    [HttpGet("leads")]
    public IActionResult Leads()
    {
        ViewData["Title"] = "Leads";
        ViewBag.Modulo = "CRM";
        return View();
    }

    /// <summary>
    /// Only sets the title and module; access rests on the class-level policy, permission and
    /// module attributes.
    /// </summary>
    [HttpGet("admin")]
    public IActionResult Admin()
    {
        ViewData["Title"] = "Pipeline: reportes avanzados";
        ViewBag.Modulo = "CRM";
        return View();
    }

    // ---------------------------------------------------------------- API (JSON)

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] string? estatus, [FromQuery] string? texto)
    {
        // Both filters may be null and pass through unchanged. Non-supervisors only get their own
        // prospects, and every result is limited to the current company.
        var lst = await _repo.ListarAsync(estatus, texto, User.EsSupervisor() ? null : Usuario(), Emp());
        return Json(new { ok = true, rows = lst });
    }

    /// <summary>
    /// Latido del radar: devuelve un token de versión del pipeline visible para el usuario.
    /// <paramref name="estatus"/> acota el latido a una etapa concreta.
    /// </summary>
    [HttpGet("api/latido")]
    public async Task<IActionResult> Latido([FromQuery] string? estatus)
    {
        // Uses the same owner and company scope as Listar, so the token is computed over the rows
        // that user can list.
        var token = await _repo.LatidoAsync(estatus, User.EsSupervisor() ? null : Usuario(), Emp());
        return Json(new { ok = true, token });
    }

    [HttpGet("api/kpis")]
    public async Task<IActionResult> Kpis()
    {
        var k = await _repo.KpisAsync(User.EsSupervisor() ? null : Usuario(), Emp());
        return Json(new { ok = true, kpis = k });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Detalle(int id)
    {
        // A prospect the user may not see answers 404 just like a missing one, so the two cases
        // look the same to the caller.
        if (!await PuedeVerAsync(id)) return NotFound();
        var p = await _repo.GetAsync(id);
        if (p == null) return NotFound();
        var hist = await _avanzado.HistorialAsync(id);
        // History comes from the stage-change service rather than the repository, and
        // oportunidades is always an empty array here.
        return Json(new { ok = true, prospecto = p, historial = hist, oportunidades = Array.Empty<object>() });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] ProspectoReq req)
    {
        // The name is the only required field, and it is checked before any database access.
        if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, error = "Falta el nombre del contacto / lead." });
        // An IdProspecto of null or 0 means a new prospect; editing one the user cannot see is
        // refused before anything changes.
        if ((req.IdProspecto ?? 0) > 0 && !await PuedeVerAsync(req.IdProspecto!.Value)) return Forbid();
        // A non-supervisor who names someone else as owner is silently switched to themselves. For
        // example, agent01 sending AsignadoA "agent02" continues as "agent01".
        if (!User.EsSupervisor() && !string.IsNullOrWhiteSpace(req.AsignadoA)
            && !string.Equals(req.AsignadoA.Trim(), Usuario(), StringComparison.OrdinalIgnoreCase))
            req.AsignadoA = Usuario(); // un agente solo asigna a sí mismo
        bool esEdicion = (req.IdProspecto ?? 0) > 0;
        // The previous owner is read before the save, because afterwards it would already hold the
        // new value. It drives both the agent rule below and the reassignment notice.
        string? duenoPrevio = esEdicion ? await _repo.DuenoDeAsync(req.IdProspecto!.Value) : null;

        // When an agent edits, whatever was sent is replaced by the stored owner, so the
        // self-assignment above only matters for new prospects. In every other case a given name
        // is resolved against the active agents, and a blank name becomes null, meaning
        // unassigned.
        if (esEdicion && !User.EsSupervisor()) req.AsignadoA = duenoPrevio; // un agente no puede re-asignarse ni desasignarse
        else if (!string.IsNullOrWhiteSpace(req.AsignadoA))
        {
            // Resuelve el usuario indicado al usuario real del sistema; uno inexistente o inactivo se rechaza.
            string? sysUser = await _routing.AgenteValidoAsync(req.AsignadoA);
            if (sysUser == null) return BadRequest(new { ok = false, error = $"El usuario '{req.AsignadoA.Trim()}' no existe, está inactivo o no el correo agente." });
            // The resolved name replaces the typed one, so stored ownership uses the system's
            // spelling of the user.
            req.AsignadoA = sysUser;
        }
        else req.AsignadoA = null;

        // Returns the prospect id, whether new or existing, and every later step uses it.
        int id = await _repo.GuardarAsync(req, Usuario());

        // Alta: se sella el origen del prospecto; un fallo aquí no impide el alta.
        if (!esEdicion)
            try { await _repo.SellarEmpresaOrigenAsync(id, HttpContext.IdProyecto()); } catch { /* no impide el alta */ }

        // Reasignación al editar: avisa en campana al nuevo responsable, salvo que se lo asigne él mismo.
        if (esEdicion && !string.IsNullOrEmpty(req.AsignadoA)
            && !string.Equals(req.AsignadoA, duenoPrevio, StringComparison.OrdinalIgnoreCase)
            && !string.Equals(req.AsignadoA, Usuario(), StringComparison.OrdinalIgnoreCase))
            _ = _notif.EnviarAsync(req.AsignadoA, "PROSPECTO", $"Prospecto asignado: {req.Nombre}", $"{req.Empresa ?? "-"} · {req.Origen ?? "-"}", $"/Crm/Pipeline#p-{id}", "CRM", "Pipeline", id);

        // Alta: calcula el score y rutea el lead automáticamente.
        if ((req.IdProspecto ?? 0) == 0)
        {
            // For a new prospect the score is computed and stored first. Routing then runs with
            // false as its second argument, and the name it returns, or null, feeds both the
            // trigger payload and the new-prospect notice.
            await _scoring.CalcularYGuardarAsync(id);
            string? asignado = await _routing.AsignarAutomaticamenteAsync(id, false);
            // Disparador event-driven 'PROSPECTO_CREADO'. No se espera su resultado.
            _ = _engine.EvaluarTriggerAsync("PROSPECTO_CREADO", new Dictionary<string, object?>
            {
                ["id_prospecto"] = id,
                ["prospecto_nombre"] = req.Nombre,
                ["prospecto_empresa"] = req.Empresa ?? "",
                ["prospecto_origen"] = req.Origen ?? "",
                ["prospecto_asignado"] = asignado ?? req.AsignadoA ?? "",
                ["origen"] = "Pipeline",
                ["origen_id"] = id
            }, null, null);
            // Campana: aviso de prospecto nuevo al agente al que se le acaba de asignar.
            if (!string.IsNullOrWhiteSpace(asignado))
                _ = _notif.EnviarAsync(asignado, "PROSPECTO", $"Prospecto nuevo: {req.Nombre}", $"{req.Empresa ?? "-"} · {req.Origen ?? "-"}", $"/Crm/Pipeline#p-{id}", "CRM", "Pipeline", id);
        }
        // The answer is sent as soon as the awaited steps finish; failures in the discarded
        // notification or trigger tasks do not change it.
        return Json(new { ok = true, idProspecto = id });
    }

    /// <summary>
    /// Revisa candidatos muy parecidos al lead antes de guardar. Indica además si hay
    /// duplicados en la cartera de otro agente y si el usuario puede fusionar.
    /// </summary>
    [HttpPost("api/dedup/check")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> DedupCheck([FromBody] DedupCheckReq req, [FromServices] IProspectoDedupService dedup)
    {
        // req can be null for an empty body, so every field is read through ?. and the query may
        // receive nulls.
        var q = new DedupQuery { Nombre = req?.Nombre, Empresa = req?.Empresa, Correo = req?.Correo, Telefono = req?.Telefono, Rfc = req?.Rfc };
        // A null owner means searching all portfolios; otherwise the search covers only the
        // caller's own prospects.
        string? usuario = User.EsSupervisor() ? null : Usuario();
        var cands = await dedup.BuscarDuplicadosAsync(q, req?.IdProspecto, usuario, null);
        bool enOtraCartera = false;
        if (usuario != null)
        {
            // The second, unscoped search runs only for agents. It detects matches in other
            // portfolios without returning them.
            var todos = await dedup.BuscarDuplicadosAsync(q, req?.IdProspecto, null, null);
            // True when some global match reaches ThresholdFuzzy and its id is not among the
            // caller's own candidates. For example, own candidates {12} and global {12, 40 above
            // the threshold} gives true because of 40, yet 40's data is never sent.
            enOtraCartera = todos.Any(g => g.Score >= ProspectoDedupService.ThresholdFuzzy && !cands.Any(c => c.IdProspecto == g.IdProspecto));
        }
        // puedeFusionar mirrors the supervisor rule that Fusionar enforces.
        return Json(new { ok = true, duplicados = cands, enOtraCartera, puedeFusionar = User.EsSupervisor() });
    }

    /// <summary>
    /// Body for DedupCheck; every field may be null, and IdProspecto, when set, is passed to the
    /// search together with the other fields.
    /// </summary>
    public class DedupCheckReq
    {
        public int? IdProspecto { get; set; }
        public string? Nombre { get; set; }
        public string? Empresa { get; set; }
        public string? Correo { get; set; }
        public string? Telefono { get; set; }
        public string? Rfc { get; set; }
    }

    /// <summary>Fusiona el lead duplicado (<paramref name="dupId"/>) en el sobreviviente (<paramref name="destId"/>).</summary>
    [HttpPost("api/{dupId:int}/fusionar/{destId:int}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Fusionar(int dupId, int destId, [FromServices] IProspectoDedupService dedup)
    {
        // Merging is supervisor-only, and both prospects must also pass PuedeVerAsync, which
        // includes the context check.
        if (!User.EsSupervisor()) return Forbid();
        if (!await PuedeVerAsync(dupId) || !await PuedeVerAsync(destId)) return NotFound(new { ok = false, error = "Prospecto no encontrado." });
        var r = await dedup.FusionarAsync(dupId, destId, Usuario());
        // A failed merge returns the service's own error text as a 400; on success the client
        // receives the id the service reports as surviving.
        if (!r.Ok) return BadRequest(new { ok = false, error = r.Error });
        return Json(new { ok = true, sobreviviente = r.SobrevivienteId });
    }

    // ---------------------------------------------------- Scoring y ruteo de leads

    [HttpGet("api/agentes-carga")]
    public async Task<IActionResult> AgentesConCarga()
        => Json(new { ok = true, agentes = await _repo.AgentesConCargaAsync() }); // combo de reasignación del dueño

    /// <summary>Conteo de leads sin asignar (campana); sólo para el supervisor.</summary>
    [HttpGet("api/sin-asignar/count")]
    public async Task<IActionResult> SinAsignarCount()
    {
        // Non-supervisors get a count of 0 rather than a refusal, so the call succeeds for every
        // role.
        if (!User.EsSupervisor()) return Json(new { ok = true, count = 0 });
        return Json(new { ok = true, count = await _repo.SinAsignarCountAsync(Emp()) });
    }

    [HttpPost("api/{id:int}/asignar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Asignar(int id, [FromBody] AsignarLeadReq req)
    {
        // Visibility is checked before loading: a hidden prospect gets 403, while a visible one
        // that no longer loads gets 404.
        if (!await PuedeVerAsync(id)) return Forbid();
        var p = await _repo.GetAsync(id);
        if (p == null) return NotFound(new { ok = false, error = "Prospecto no encontrado." });
        // req may be null; a missing or blank Usuario means the caller.
        string usuario = string.IsNullOrWhiteSpace(req?.Usuario) ? Usuario() : req.Usuario.Trim();
        // An agent can only assign to themselves. Whatever they send, the target becomes their own
        // name and skips validation; a supervisor's target is resolved and rejected when not
        // found.
        if (!User.EsSupervisor()) usuario = Usuario();
        else
        {
            // Se resuelve el usuario exacto; un destino inexistente o inactivo se rechaza.
            string? sysUser = await _routing.AgenteValidoAsync(usuario);
            if (sysUser == null) return BadRequest(new { ok = false, error = $"El usuario '{usuario}' no existe, está inactivo o no el correo agente." });
            usuario = sysUser;
        }
        // The assignment is stored before the notice, and the notice is sent even when the
        // prospect already belonged to that user.
        await _repo.AsignarAsync(id, usuario);
        // Campana: aviso al usuario al que se le asigna el prospecto.
        _ = _notif.EnviarAsync(usuario, "PROSPECTO", $"Prospecto asignado: {p.Nombre}",
            $"{p.Empresa ?? "-"} · {p.Origen ?? "-"}{(string.IsNullOrEmpty(p.Campania) ? "" : " · Campaña: " + p.Campania)}",
            $"/Crm/Pipeline#p-{id}", "CRM", "Pipeline", id);
        return Json(new { ok = true, asignadoA = usuario });
    }

    [HttpPost("api/{id:int}/estatus")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarEstatus(int id, [FromBody] CambioEtapaReq req)
    {
        if (string.IsNullOrWhiteSpace(req.NuevoEstatus)) return BadRequest(new { ok = false, error = "Indica el estatus." });
        if (!await PuedeVerAsync(id)) return Forbid();
        // Normalized before the service sees it; for example " ganado " becomes "GANADO".
        req.NuevoEstatus = req.NuevoEstatus.Trim().ToUpperInvariant();
        CambioEtapaResultado r;
        try
        {
            // The service applies the stage rules. A PipelineReglaException reaches the client
            // with its own message, while an ArgumentException becomes a generic invalid-status
            // message.
            r = await _avanzado.CambiarEtapaAsync(id, req.NuevoEstatus, Usuario(), req.IdMotivoCierre, User.EsSupervisor(), false, true);
        }
        catch (PipelineReglaException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
        catch (ArgumentException) { return BadRequest(new { ok = false, error = "Estatus inválido." }); }
        return Json(new { ok = true, cambio = r.Cambio, etapaAnterior = r.EtapaAnterior, etapa = r.EtapaNueva, sugerirVincular = r.SugerirVincular });
    }

    [HttpGet("api/motivos-cierre")]
    public async Task<IActionResult> MotivosCierre([FromQuery] string? tipo)
    {
        // A missing tipo becomes an empty string, and any other value is trimmed and upper-cased;
        // for example "perdido" becomes "PERDIDO".
        var lst = await _repo.ListarMotivosAsync((tipo ?? "").Trim().ToUpperInvariant());
        return Json(new { ok = true, rows = lst });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        // Only InvalidOperationException becomes a 400 with its message; any other exception
        // propagates.
        try { await _repo.EliminarAsync(id); }
        catch (InvalidOperationException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
        return Json(new { ok = true });
    }

    /// <summary>
    /// Vincula el prospecto con su cliente: si ya existe se liga; si no, indica que hace falta el alta
    /// y devuelve los datos para precargarla.
    /// </summary>
    [HttpPost("api/{id:int}/vincular-cliente")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> VincularCliente(int id)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        // The service result is copied field by field, Ok included, so a failed link still answers
        // 200 with ok false.
        var r = await _vinculacion.VincularAsync(id, Usuario());
        return Json(new
        {
            ok = r.Ok, vinculado = r.Vinculado, yaVinculado = r.YaVinculado, necesitaAlta = r.NecesitaAlta,
            idEmpresa = r.IdEmpresa, beid = r.BusinessEntityID, razonSocial = r.RazonSocial,
            mensaje = r.Mensaje, prefill = r.Prefill
        });
    }

    [HttpPost("api/{id:int}/score")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CalcularScore(int id)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        // Recomputes and stores the score for this single prospect, then returns it.
        var s = await _scoring.CalcularYGuardarAsync(id);
        return Json(new { ok = true, score = s });
    }

    /// <summary>
    /// Recalcula el score de todo el radar; supervisor. Si la cola de segundo plano está disponible se
    /// encola el recálculo; si no, se recalcula en la misma petición.
    /// </summary>
    [HttpPost("api/scoring/recalcular-todos")]
    [EnableRateLimiting("HeavyOpPolicy")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> RecalcularTodos()
    {
        if (!User.EsSupervisor()) return Forbid();
        // GetService returns null when the queue type is not registered. In that case the
        // recalculation runs inside the request and the response reports how many prospects were
        // processed.
        if (HttpContext.RequestServices.GetService(typeof(LeadScoringRecalculoCola)) is LeadScoringRecalculoCola cola)
        {
            cola.Encolar(Emp());
            return Json(new { ok = true, encolado = true, mensaje = "Recálculo del score encolado en segundo plano." });
        }
        int total = await _scoring.RecalcularTodosAsync();
        return Json(new { ok = true, total });
    }

    /// <summary>Genera el informe de inteligencia comercial con IA para un prospecto.</summary>
    [HttpPost("api/{id:int}/analizar-ia")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> AnalizarIa(int id, [FromServices] IPipelineIaService ia)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        var analisis = await ia.AnalizarProspectoAsync(id, Usuario());
        // A null analysis answers 200 with ok false and a fixed message rather than an error
        // status.
        if (analisis is null) return Json(new { ok = false, error = "No se pudo obtener el análisis de la IA en este momento." });
        return Json(new { ok = true, analisis });
    }

    // ---------------------------------------------------- Reglas de ruteo de leads

    [HttpGet("api/routing/reglas")]
    public async Task<IActionResult> ListarReglasRouting()
        => Json(new { ok = true, reglas = await _routing.ListarReglasAsync() });

    [HttpPost("api/routing/reglas/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarReglaRouting([FromBody] RoutingReglaDto req)
    {
        if (!User.EsSupervisor()) return Forbid();
        if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, error = "Captura un nombre." });
        // The type is normalized and must be one of the three listed values. For example,
        // "round_robin " becomes "ROUND_ROBIN" and passes, while "RANDOM" is rejected.
        req.TipoAsignacion = (req.TipoAsignacion ?? "").Trim().ToUpperInvariant();
        if (Array.IndexOf(new[] { "ROUND_ROBIN", "BALANCEADO", "PUNTUADO" }, req.TipoAsignacion) < 0)
            return BadRequest(new { ok = false, error = "Tipo de asignación inválido." });
        int id = await _routing.GuardarReglaAsync(req);
        return Json(new { ok = true, idRegla = id });
    }

    [HttpPost("api/routing/reglas/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarReglaRouting(int id)
    {
        if (!User.EsSupervisor()) return Forbid();
        await _routing.EliminarReglaAsync(id);
        return Json(new { ok = true });
    }

    /// <summary>Recalcula el ruteo de UN lead (manual).</summary>
    [HttpPost("api/{id:int}/asignar-auto")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> AsignarAuto(int id)
    {
        // Non-supervisors get an explicit 403 with a JSON message here, whereas a failed
        // visibility check below returns a bare Forbid.
        if (!User.EsSupervisor()) return StatusCode(StatusCodes.Status403Forbidden, new { ok = false, error = "Sólo un supervisor puede usar la asignación automática." });
        if (!await PuedeVerAsync(id)) return Forbid();
        // Passes true as the second argument, unlike the false used when prospects are created or
        // imported.
        string? asig = await _routing.AsignarAutomaticamenteAsync(id, true);
        return Json(new { ok = true, asignadoA = asig });
    }

    // ---------------------------------------------------- Forecast

    /// <summary>Resumen de forecast del equipo; supervisor.</summary>
    [HttpGet("api/forecast")]
    public async Task<IActionResult> Forecast([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    {
        if (!User.EsSupervisor()) return Forbid();
        // Each bound defaults on its own. With no dates the window runs from one month before to
        // six months after the server's local current time.
        var fDesde = desde ?? DateTime.Now.AddMonths(-1);
        var fHasta = hasta ?? DateTime.Now.AddMonths(6);
        return Json(new
        {
            ok = true,
            forecast = await _forecast.ForecastPorVendedorAsync(fDesde, fHasta)
        });
    }

    /// <summary>Forecast de UN vendedor; el supervisor o el propio vendedor.</summary>
    [HttpGet("api/forecast/usuario/{usuario}")]
    public async Task<IActionResult> ForecastUsuario(string usuario, [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    {
        // A seller may read only their own forecast, with the name compared ignoring case; a
        // supervisor may read anyone's.
        if (!User.EsSupervisor() && !string.Equals(usuario, Usuario(), StringComparison.OrdinalIgnoreCase)) return Forbid();
        var fDesde = desde ?? DateTime.Now.AddMonths(-1);
        var fHasta = hasta ?? DateTime.Now.AddMonths(6);
        return Json(new { ok = true, forecast = await _forecast.ForecastUsuarioAsync(usuario, fDesde, fHasta) });
    }

    /// <summary>
    /// Body for GuardarProb; Etapa defaults to an empty string, and Probabilidad reaches the
    /// service with no range check in this method.
    /// </summary>
    public class ProbReq { public string Etapa { get; set; } = ""; public int Probabilidad { get; set; } }

    /// <summary>Probabilidad configurada por etapa del Kanban.</summary>
    [HttpGet("api/forecast/probabilidades")]
    public async Task<IActionResult> Probabilidades() => Json(new { ok = true, probs = await _forecast.GetProbabilidadesAsync() });

    /// <summary>Guarda la probabilidad de la etapa; supervisor.</summary>
    [HttpPost("api/forecast/probabilidades/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarProb([FromBody] ProbReq req)
    {
        if (!User.EsSupervisor()) return Forbid();
        await _forecast.GuardarProbabilidadAsync(req.Etapa, req.Probabilidad);
        return Json(new { ok = true });
    }

    /// <summary>Acción masiva sobre varios prospectos (estatus o agente); sólo el supervisor puede reasignar.</summary>
    [HttpPost("api/bulk")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Bulk([FromBody] BulkAccionReq req)
    {
        // Non-supervisors lose any reassignment target before anything else runs, so their bulk
        // request can only change status. The req != null guard lets the null check below answer
        // instead of throwing.
        if (!User.EsSupervisor() && req != null) req.AsignarA = null;
        if (req == null) return BadRequest(new { ok = false, error = "Selecciona al menos un prospecto." });
        // Valida / resuelve el usuario destino antes de tratar todo el lote.
        if (!string.IsNullOrWhiteSpace(req.AsignarA))
        {
            // The target is resolved once, before the batch, so one unknown user rejects the whole
            // request.
            string? sysUser = await _routing.AgenteValidoAsync(req.AsignarA);
            if (sysUser == null) return BadRequest(new { ok = false, error = $"El usuario '{req.AsignarA.Trim()}' no existe, está inactivo o no el correo agente." });
            req.AsignarA = sysUser;
        }
        int n;
        try
        {
            // Passes the acting user, the owner filter (null for supervisors) and the company; the
            // result is the number of affected prospects.
            n = await _avanzado.AccionMasivaAsync(req, Usuario(), User.EsSupervisor() ? null : Usuario(), Emp());
        }
        catch (PipelineReglaException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
        catch (ArgumentException) { return BadRequest(new { ok = false, error = "Acción no soportada." }); }
        return Json(new { ok = true, afectados = n });
    }

    /// <summary>
    /// Importa prospectos desde un .xlsx/.csv con dedupe opcional: guarda los nuevos y a los que
    /// coinciden con uno existente los cuenta como duplicados y los reporta para fusionarlos después.
    /// Usa MiniExcelLibs para leer el archivo y mapear columnas por encabezado (alias castellano/inglés).
    /// </summary>
    [HttpPost("api/importar")]
    [ValidateAntiForgeryToken]
    [RequestSizeLimit(25_000_000)]
    public async Task<IActionResult> Importar(IFormFile? archivo, [FromForm] bool dedupear, [FromServices] IProspectoDedupService dedup)
    {
        // Only the extension of the file name is checked, ignoring case; the content is only
        // verified when it is parsed.
        if (archivo == null || archivo.Length == 0) return BadRequest(new { ok = false, error = "Selecciona un archivo .xlsx o .csv." });
        var nombreArchivo = (archivo.FileName ?? "").ToLowerInvariant();
        if (!nombreArchivo.EndsWith(".xlsx") && !nombreArchivo.EndsWith(".csv"))
            return BadRequest(new { ok = false, error = "El archivo debe ser .xlsx o .csv." });

        List<IDictionary<string, object?>> filas;
        try
        {
            using var ms = new MemoryStream();
            // The upload is copied into memory, so the CSV can be re-encoded in place and the
            // stream rewound. The 25 MB request limit bounds this buffer.
            await archivo.OpenReadStream().CopyToAsync(ms);
            ms.Position = 0;
            var tipo = nombreArchivo.EndsWith(".csv") ? MiniExcelLibs.ExcelType.CSV : MiniExcelLibs.ExcelType.XLSX;
            // Los CSV se convierten a UTF-8 antes de llegar a MiniExcel (ver ConvertirCsvAUtf8).
            // XLSX pasa directo.
            if (tipo == MiniExcelLibs.ExcelType.CSV) ConvertirCsvAUtf8(ms);
            // Reads one row past the limit so truncation can be detected without keeping more rows
            // than needed. For example, a sheet with 7000 data rows yields 5001 rows, Total 5000
            // and Truncado true; the header row supplies the keys.
            filas = ms.Query(useHeaderRow: true, excelType: tipo).Cast<IDictionary<string, object?>>().Take(IMPORT_MAX_FILAS + 1).ToList();
        }
        catch (Exception ex)
        {
            // Any parse failure is logged with its message, but the client only gets a generic
            // text.
            SysLogger.Log($"[Pipeline.Importar] No se pudo leer el archivo: {ex.Message}");
            return BadRequest(new { ok = false, error = "No se pudo leer el archivo. Verifica el formato." });
        }

        var resumen = new ImportarResumen { Total = Math.Min(filas.Count, IMPORT_MAX_FILAS), Truncado = filas.Count > IMPORT_MAX_FILAS };
        // Null for supervisors, otherwise the caller. It only decides how much detail about
        // existing duplicates the caller may see.
        string? usuario = User.EsSupervisor() ? null : Usuario();
        // Tracks the spreadsheet row number: it starts at 1 for the header and is incremented
        // before each data row, so the first data row is reported as 2.
        int fila = 1;
        foreach (var row in filas.Take(IMPORT_MAX_FILAS))
        {
            fila++; // la fila 1 es el encabezado
            var norm = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // Keys are trimmed and looked up ignoring case, and values become trimmed strings with
            // null turned into "". If two headers trim to the same key, the later column wins.
            foreach (var kv in row) if (kv.Key != null) norm[kv.Key.Trim()] = kv.Value?.ToString()?.Trim() ?? "";

            // Aliases are tried in order, so when both "nombre" and "name" are filled, "nombre" is
            // used.
            string nombre = Val(norm, "nombre", "nombre_contacto", "name", "prospecto");
            // A row without a name counts as an error. Only the first 50 error details are kept,
            // while the counter keeps growing.
            if (string.IsNullOrWhiteSpace(nombre)) { resumen.Errores++; if (resumen.DetalleErrores.Count < 50) resumen.DetalleErrores.Add(new { fila, error = "Sin nombre" }); continue; }
            string empresa = Val(norm, "empresa", "razon_social", "razón social", "company", "compañia", "compania");
            string correo = Val(norm, "correo", "email", "e-mail", "mail", "correo_electronico", "correo electrónico");
            string telefono = Val(norm, "telefono", "teléfono", "tel", "phone", "celular", "movil", "móvil", "whatsapp");
            string rfc = Val(norm, "rfc");
            string ciudad = Val(norm, "ciudad");
            string origen = Val(norm, "origen", "source");

            try
            {
                // Con dedupe activado, una fila que coincide con un prospecto existente se reporta como duplicada.
                if (dedupear)
                {
                    // The search ignores ownership (null owner), so a row matching a prospect in
                    // any portfolio counts as a duplicate and is not saved.
                    var cands = await dedup.BuscarDuplicadosAsync(new DedupQuery { Nombre = nombre, Empresa = empresa, Correo = correo, Telefono = telefono, Rfc = rfc }, null, null, null);
                    // Only the first candidate at or above ThresholdFuzzy decides; if none reaches
                    // it, the row is created.
                    var dup = cands.FirstOrDefault(c => c.Score >= ProspectoDedupService.ThresholdFuzzy);
                    if (dup != null)
                    {
                        resumen.Duplicados++;
                        // The existing prospect's id, name and reason are shown only to a
                        // supervisor or to the agent who owns it. Anyone else gets nulls and a
                        // generic notice.
                        bool visiblePara = usuario == null || string.Equals(dup.AsignadoA, usuario, StringComparison.OrdinalIgnoreCase);
                        if (resumen.DetalleDuplicados.Count < 50) resumen.DetalleDuplicados.Add(visiblePara
                            ? new { fila, nombre, existenteId = (int?)dup.IdProspecto, existente = dup.Nombre, motivo = (string?)dup.Motivo }
                            : new { fila, nombre, existenteId = (int?)null, existente = (string?)null, motivo = (string?)"Ya existe el prospecto - avisá al responsable para fusionar" });
                        continue;
                    }
                }

                // Blank optional fields are stored as null, origin defaults to "Importación" and
                // status to "Nuevo". Agents import into their own portfolio, while supervisor
                // imports start unassigned before routing.
                int id = await _repo.GuardarAsync(new ProspectoReq
                {
                    IdProspecto = null, Nombre = nombre, Empresa = string.IsNullOrWhiteSpace(empresa) ? null : empresa,
                    Correo = string.IsNullOrWhiteSpace(correo) ? null : correo, Telefono = string.IsNullOrWhiteSpace(telefono) ? null : telefono,
                    RFC = string.IsNullOrWhiteSpace(rfc) ? null : rfc, Ciudad = string.IsNullOrWhiteSpace(ciudad) ? null : ciudad,
                    Origen = string.IsNullOrWhiteSpace(origen) ? "Importación" : origen, Estatus = "Nuevo",
                    AsignadoA = User.EsSupervisor() ? null : Usuario()
                }, Usuario());
                resumen.Creados++;
                // Sealing, scoring and routing each have their own try. A failure in one is
                // logged, or ignored in the case of sealing, and neither undoes the created
                // prospect nor skips the next step.
                if (id > 0)
                    try { await _repo.SellarEmpresaOrigenAsync(id, HttpContext.IdProyecto()); } catch { /* no impide el alta */ }
                if (id > 0)
                {
                    try { await _scoring.CalcularYGuardarAsync(id); }
                    catch (Exception ex) { SysLogger.Log($"[Pipeline.Importar] Scoring fila {fila}: {ex.Message}"); }
                    try
                    {
                        // Counts only rows for which routing returned a non-empty name.
                        if (!string.IsNullOrEmpty(await _routing.AsignarAutomaticamenteAsync(id, false))) resumen.Asignados++;
                    }
                    catch (Exception ex) { SysLogger.Log($"[Pipeline.Importar] Ruteo fila {fila}: {ex.Message}"); }
                }
            }
            catch (Exception ex) { resumen.Errores++; SysLogger.Log($"[Pipeline.Importar] Fila {fila}: {ex.Message}"); if (resumen.DetalleErrores.Count < 50) resumen.DetalleErrores.Add(new { fila, error = "No se pudo guardar la fila." }); }
        }
        // Answers 200 with the summary even when every row failed.
        return Json(new { ok = true, resumen });
    }

    /// <summary>
    /// Summary returned by Importar. Each processed row adds one to Creados, Duplicados or Errores,
    /// while Asignados counts the created rows that routing assigned.
    /// </summary>
    public class ImportarResumen
    {
        public int Total { get; set; }
        public int Creados { get; set; }
        public int Duplicados { get; set; }
        public int Errores { get; set; }
        public int Asignados { get; set; }
        /// <summary>
        /// True when the file held more than IMPORT_MAX_FILAS data rows, so the rest were not read.
        /// </summary>
        public bool Truncado { get; set; }
        /// <summary>
        /// Both detail lists are capped at 50 entries by Importar, even when the counters are
        /// higher.
        /// </summary>
        public List<object> DetalleDuplicados { get; set; } = new();
        public List<object> DetalleErrores { get; set; } = new();
    }

    /// <summary>
    /// Body for GuardarReglasScoring; a null body or a null list is treated as empty.
    /// </summary>
    public class ScoringGuardarReq
    {
        public List<ScoringReglaEdit>? Reglas { get; set; }
    }

    /// <summary>
    /// Si el CSV no es UTF-8 válido, lo interpreta como Windows-1252 y reescribe el
    /// <see cref="MemoryStream"/> in situ como UTF-8 con BOM, para que el parser de MiniExcelLibs
    /// sólo vea bytes válidos. Un CSV que ya es UTF-8 válido se deja tal cual.
    /// </summary>
    private static void ConvertirCsvAUtf8(MemoryStream ms)
    {
        // The whole buffer is copied out so it can be test-decoded without moving the stream.
        var raw = ms.ToArray();
        bool esUtf8Valido = false;
        try
        {
            // The strict decoder throws DecoderFallbackException on the first invalid byte
            // sequence, which is how a non-UTF-8 file is detected. A plain ASCII file passes as
            // valid UTF-8 and is left untouched.
            _ = new System.Text.UTF8Encoding(false, throwOnInvalidBytes: true).GetString(raw);
            esUtf8Valido = true;
        }
        catch (System.Text.DecoderFallbackException)
        {
            // bytes inválidos en UTF-8 → se asume Windows-1252 y se convierte
        }
        if (esUtf8Valido)
        {
            // A valid file only needs its position reset to 0, so reading starts at the first
            // byte.
            ms.Position = 0;
            return;
        }

        // Code page 1252 is not available in .NET without registering the code-pages provider, so
        // registration must come before GetEncoding.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);
        var cp1252 = System.Text.Encoding.GetEncoding(1252);
        var str = cp1252.GetString(raw);
        var utf8Con = new System.Text.UTF8Encoding(true); // encoderShouldEmitUTF8Identifier = true
        var preamble = utf8Con.GetPreamble();
        // The UTF-8 BOM goes first, followed by the text re-encoded as UTF-8.
        var converted = System.Linq.Enumerable.Concat(preamble, utf8Con.GetBytes(str)).ToArray();
        // Truncating and then writing replaces the content of the caller's stream in place, so
        // Importar reads the converted bytes from the same object.
        ms.SetLength(0);
        ms.Write(converted, 0, converted.Length);
        ms.Position = 0;
    }

    /// <summary>Primer valor no vacío entre varios alias de encabezado.</summary>
    private static string Val(Dictionary<string, string> row, params string[] aliases)
    {
        // Importar builds the dictionary ignoring case, so "EMAIL" matches the alias "email".
        // Blank values are skipped so a later alias can supply the field, and "" is returned when
        // none has a value.
        foreach (var a in aliases)
            if (row.TryGetValue(a, out var v) && !string.IsNullOrWhiteSpace(v)) return v.Trim();
        return "";
    }

    // --------------------------------------------------- Scoring personalizable — reglas (rev3)

    /// <summary>Tipos cuyo parámetro es un monto (decimal) o un número de días (int >= 1).</summary>
    private static readonly string[] TiposParamMonto = { LeadScoringService.MONTO_MIN, LeadScoringService.MONTO_MIN_ALIAS, LeadScoringService.MONTO_ALIAS };
    /// <summary>
    /// Both arrays are compared with Tipo after it is trimmed and upper-cased, and they choose
    /// which branch of ValidarReglaScoring parses the parameter.
    /// </summary>
    private static readonly string[] TiposParamDias = { LeadScoringService.DIAS_SIN_ACTIVIDAD, LeadScoringService.DIAS_SIN_ACTIVIDAD_ALIAS };

    /// <summary>
    /// Matches one or more digits, optionally followed by a semicolon and more digits, with spaces
    /// allowed around the semicolon. "2", "2;7" and "2 ; 7" match; "2;" and ";7" do not.
    /// </summary>
    private static readonly Regex RxActividad = new(@"^\d+\s*(?:;\s*\d+)?$", RegexOptions.Compiled);
    /// <summary>
    /// Allows only ASCII letters, digits, underscore and hyphen, so spaces and accented letters
    /// make a value invalid.
    /// </summary>
    private static readonly Regex RxOrigen = new(@"^[A-Za-z0-9_\-]+$", RegexOptions.Compiled);
    private static readonly Regex RxEstatus = new(@"^[A-Za-z0-9_\-]+$", RegexOptions.Compiled);

    /// <summary>Carga / refresca el panel de "puntuación de interés".</summary>
    [HttpGet("api/scoring/reglas")]
    public async Task<IActionResult> ListarReglasScoring([FromServices] ICrmDbContext crmDb)
    {
        try
        {
            using var cn = crmDb.OpenConnection();
            var reglas = await cn.ListarReglasScoring();            // (ambos roles: el panel se muestra de sólo lectura al agente)
            var origenes = await cn.ListarOrigenesUsadosLead();     // sugerencias para el select de origen
            return Json(new { ok = true, puedeEditar = User.EsSupervisor(), tipos = LeadScoringService.TiposSoportados, origenes, reglas });
        }
        catch (Exception ex)
        {
            // Any failure is logged and answered as 200 with ok false instead of an error status.
            SysLogger.Log($"[Pipeline.ListarReglasScoring] {ex.Message}");
            return Json(new { ok = false, error = "No se pudieron cargar las reglas en este momento." });
        }
    }

    /// <summary>
    /// Guarda en bloque las reglas de puntaje (inserta las nuevas y actualiza las existentes) en una
    /// transacción, después de validarlas todas; luego invalida la caché de reglas del scoring.
    /// </summary>
    [HttpPost("api/scoring/reglas/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarReglasScoring([FromBody] ScoringGuardarReq req, [FromServices] ICrmDbContext crmDb)
    {
        if (!User.EsSupervisor()) return Forbid();
        // A null body and a null list both become an empty list and get the same 400.
        var list = req?.Reglas ?? new List<ScoringReglaEdit>();
        if (list.Count == 0) return BadRequest(new { ok = false, error = "No hay reglas para guardar." });
        if (list.Count > 200) return BadRequest(new { ok = false, error = "Demasiadas reglas en un guardado." });

        // Validar todas las reglas ANTES de tocar la BD (todo o nada).
        for (int i = 0; i < list.Count; i++)
        {
            // Validation also normalizes each rule in place, so the saved values are the
            // normalized ones. The first invalid rule stops the whole save with its 1-based
            // position, for example "Regla 3: Indica un nombre."
            string? err = ValidarReglaScoring(list[i]);
            if (err != null) return BadRequest(new { ok = false, error = $"Regla {i + 1}: {err}" });
        }

        try
        {
            using var cn = crmDb.OpenConnection();
            using var tx = cn.BeginTransaction();
            int guardadas = 0;
            foreach (var r in list)
            {
                // An IdRegla above zero updates an existing rule and zero inserts a new one;
                // negative ids were already rejected by validation.
                if (r.IdRegla > 0)
                {
                    guardadas += await cn.ActualizarReglaScoring(tx, r);
                }
                else
                {
                    // The new key is "SCR" followed by the first 20 of the Guid's 32 hex digits,
                    // upper-cased, giving 23 characters.
                    string nueva = "SCR" + Guid.NewGuid().ToString("N")[..20].ToUpperInvariant();
                    guardadas += await cn.InsertarReglaScoring(tx, nueva, r);
                }
            }
            // Commit runs only after every rule was written. If any write throws, Commit is never
            // reached and the catch answers ok false.
            tx.Commit();
            // The rules cache is invalidated only after a successful commit; a failed save leaves
            // it as it was.
            _scoring.InvalidarCacheReglas();
            SysLogger.Log($"[Pipeline.Scoring] {Usuario()} guardó {guardadas} regla(s) de interés.");
            return Json(new { ok = true, guardadas });
        }
        catch (Exception ex)
        {
            SysLogger.Log($"[Pipeline.GuardarReglasScoring] {ex.Message}");
            return Json(new { ok = false, error = "No se pudieron guardar las reglas en este momento." });
        }
    }

    /// <summary>Encola el recálculo del score de todo el radar en segundo plano; supervisor.</summary>
    [HttpPost("api/scoring/recalcular")]
    [EnableRateLimiting("HeavyOpPolicy")]
    [ValidateAntiForgeryToken]
    public IActionResult RecalcularScoringSegundoPlano([FromServices] LeadScoringRecalculoCola cola)
    {
        if (!User.EsSupervisor()) return Forbid();
        // Encolar reports whether a new run was queued. False still answers ok true, with a
        // message that a recalculation is already in progress.
        bool encolado = cola.Encolar(Emp());
        return Json(new { ok = true, encolado, mensaje = encolado ? "Recalculando el score en segundo plano." : "Ya hay un recálculo en curso." });
    }

    /// <summary>
    /// Valida y normaliza una regla antes de insertar / actualizar. Devuelve el mensaje de error (o null si
    /// es correcta) y deja los campos normalizados en la regla (Tipo en mayúsculas, Parametro formateado).
    /// </summary>
    private static string? ValidarReglaScoring(ScoringReglaEdit? r)
    {
        if (r == null) return "Regla inválida.";
        if (r.IdRegla < 0) return "Identificador de regla inválido.";
        // Nombre, and Tipo below, are written back trimmed before later checks run, so a rejected
        // rule may already hold normalized values.
        r.Nombre = (r.Nombre ?? "").Trim();
        if (r.Nombre.Length == 0) return "Indica un nombre.";
        if (r.Nombre.Length > 100) return "El nombre no puede superar 100 caracteres.";
        r.Tipo = (r.Tipo ?? "").Trim().ToUpperInvariant();
        if (!LeadScoringService.TiposSoportados.Contains(r.Tipo)) return "Tipo de condición inválido.";
        // Points must lie within -100 to 100 and Orden within 0 to 10000, both inclusive.
        if (r.Puntos < -100 || r.Puntos > 100) return "Los puntos deben estar entre -100 y 100.";
        if (r.Orden < 0 || r.Orden > 10_000) return "Orden inválido.";

        // The parameter is trimmed and its length checked for every type, including types that
        // then discard it.
        string param = (r.Parametro ?? "").Trim();
        if (param.Length > 100) return "El parámetro no puede superar 100 caracteres.";

        if (TiposParamMonto.Contains(r.Tipo))
        {
            // "Monto >= X": se normaliza con punto como separador decimal.
            if (!decimal.TryParse(param, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, out var monto)
                || monto <= 0 || monto > 999_999_999m)
                return "El monto debe ser un número mayor a 0 (que máximo dos decimales) de hasta 999,999,999.99.";
            // The parse allows only digits and one decimal point, with no sign, thousands
            // separator or spaces. For example "1500.50" is stored as "1500.50", since decimal
            // keeps the scale, while "1,500" and "-5" are rejected.
            r.Parametro = monto.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
        else if (TiposParamDias.Contains(r.Tipo))
        {
            // NumberStyles.None accepts digits only, so "+7" and "7.0" fail, while "007" parses to
            // 7 and is stored as "7".
            if (!int.TryParse(param, System.Globalization.NumberStyles.None, System.Globalization.CultureInfo.InvariantCulture, out int dias) || dias < 1 || dias > 100_000)
                return "Los días deben ser un número entero de 1 a 100000.";
            r.Parametro = dias.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
        else if (r.Tipo == LeadScoringService.ACTIVIDAD_PENDIENTE)
        {
            // "N" o "N;días": cantidad mínima y días de frescura opcionales.
            if (!RxActividad.IsMatch(param)) return "Actividad pendiente como \"N\" o \"N;días\" (por ejemplo \"2;7\").";
            // The regex guarantees one or two all-digit parts, and int.Parse tolerates the spaces
            // it allows; "2 ; 7" gives 2 and 7. The parameter is then stored as typed after
            // trimming, not rebuilt.
            string[] partes = param.Split(';');
            int fuerza = int.Parse(partes[0], System.Globalization.CultureInfo.InvariantCulture);
            if (fuerza < 1 || fuerza > 100_000) return "La cantidad de fuerza debe ser de 1 a 100000.";
            // A second part of 0 is rejected, so a freshness window is at least one day.
            if (partes.Length > 1 && int.Parse(partes[1], System.Globalization.CultureInfo.InvariantCulture) < 1)
                return "Los días de frescura de la actividad deben ser al menos 1.";
            r.Parametro = param;
        }
        else if (r.Tipo == LeadScoringService.ORIGEN_IN)
        {
            // Origen del lead = uno de los valores separados por coma (p. ej. "Facebook,Google,Referido").
            var lista = param.Split(',', StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()).Where(x => x.Length > 0).ToList();
            if (lista.Count == 0) return "Indica al menos un origen.";
            if (lista.Any(x => x.Length > 50 || !RxOrigen.IsMatch(x))) return "Cada origen admite solo letras, números, guiones y no más de 50 caracteres.";
            r.Parametro = string.Join(",", lista);                    // sin espacios sobrantes
        }
        else if (r.Tipo == LeadScoringService.ESTATUS_IN)
        {
            // Takes a single stage code with no commas and upper-cases it, so "nuevo" becomes
            // "NUEVO"; an empty parameter fails the regex.
            if (!RxEstatus.IsMatch(param)) return "La etapa solo admite letras, números y guiones.";
            r.Parametro = param.ToUpperInvariant();
        }
        else                                                            // resto de tipos: no llevan parámetro
        {
            // Any other supported type stores null, discarding whatever parameter was sent.
            r.Parametro = null;
        }
        // Null means the rule is valid and already normalized.
        return null;
    }
}
