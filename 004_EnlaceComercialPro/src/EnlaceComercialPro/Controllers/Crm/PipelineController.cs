/*
 * Serves the sales pipeline pages and a JSON API under Crm/Pipeline for prospects, lead scoring,
 * routing rules, forecasts and bulk actions. Most actions hand off to one injected service and
 * wrap its result as { ok = true, ... }. Creating a new prospect does more: after the save it
 * scores the lead, auto-assigns a seller, fires the PROSPECTO_CREADO automation trigger and, when
 * a seller was found, notifies that seller. A status change first reads the prospect so that the
 * ETAPA_CAMBIADA trigger gets both the old and the new status.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Pipeline;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Pipeline")]
public class PipelineController : Controller
{
    private readonly IPipelineRepository _repo;
    private readonly ILeadScoringService _scoring;
    private readonly ILeadRoutingService _routing;
    private readonly IForecastService _forecast;
    private readonly IPipelineAvanzadoService _avanzado;
    private readonly EnlaceComercialPro.Services.Crm.Automatizacion.IAutomationEngineService _engine;
    private readonly EnlaceComercialPro.Services.Crm.Notificaciones.INotificacionesService _notif;

    public PipelineController(IPipelineRepository repo, ILeadScoringService scoring, ILeadRoutingService routing,
        IForecastService forecast, IPipelineAvanzadoService avanzado,
        EnlaceComercialPro.Services.Crm.Automatizacion.IAutomationEngineService engine,
        EnlaceComercialPro.Services.Crm.Notificaciones.INotificacionesService notif)
    { _repo = repo; _scoring = scoring; _routing = routing; _forecast = forecast; _avanzado = avanzado; _engine = engine; _notif = notif; }

    /// <summary>
    /// This is the signed-in user's name, recorded as the author of saves, stage changes and bulk
    /// actions. It falls back to "Sistema" when the identity has no name.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "Sistema";

    [HttpGet("")]
    public async Task<IActionResult> Index()
    {
        ViewBag.SubMenu = "CrmPipeline"; ViewData["Title"] = "Pipeline de Ventas";
        ViewBag.Kpis = await _repo.KpisAsync();
        return View();
    }

    [HttpGet("admin")]
    public IActionResult Admin()
    {
        ViewBag.SubMenu = "CrmPipeline"; ViewData["Title"] = "Admin Pipeline";
        return View("~/Views/Crm/Pipeline/Admin.cshtml");
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] string? estatus, [FromQuery] string? texto)
        => Json(new { ok = true, data = await _repo.ListarAsync(estatus, texto) });

    [HttpGet("api/kpis")]
    public async Task<IActionResult> Kpis() => Json(new { ok = true, kpis = await _repo.KpisAsync() });

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Detalle(int id)
    {
        // Returns 404 for an unknown id before loading the prospect's opportunities and stage
        // history.
        var p = await _repo.GetAsync(id);
        if (p == null) return NotFound();
        var oport = await _repo.OportunidadesAsync(id);
        var hist = await _avanzado.HistorialAsync(id);
        return Json(new { ok = true, prospecto = p, oportunidades = oport, historial = hist });
    }

    [HttpPost("api/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] ProspectoReq req)
    {
        if (string.IsNullOrWhiteSpace(req.Nombre))
            return BadRequest(new { ok = false, error = "Nombre es requerido." });
        // The repository returns the prospect id for both inserts and updates, so after a create
        // the follow-up steps below work with the newly assigned id.
        int id = await _repo.GuardarAsync(req, Usuario());

        // A null or zero IdProspecto marks a new prospect; only then do scoring, routing, the
        // trigger and the notification run, so edits skip all of them.
        if (req.IdProspecto == null || req.IdProspecto == 0)
        {
            await _scoring.CalcularYGuardarAsync(id);
            // Asignar automáticamente el nuevo lead
            var vendedorAsig = await _routing.AsignarAutomaticamenteAsync(id);
            // The call is not awaited, so the JSON reply is sent without waiting for automations.
            // The context prefers the routed seller over the requested AsignadoA and turns a null
            // empresa or origen into an empty string.
            _engine.EvaluarTriggerAsync("PROSPECTO_CREADO", new Dictionary<string, object?>
            {
                ["idProspecto"] = id, ["nombre"] = req.Nombre, ["empresa"] = req.Empresa ?? "", ["origen"] = req.Origen ?? "",
                ["asignadoA"] = vendedorAsig ?? req.AsignadoA ?? "", ["entidadTipo"] = "Prospecto", ["entidadId"] = id
            });
            // The seller is notified only when routing returned a non-blank seller; this call is
            // not awaited either.
            if (!string.IsNullOrWhiteSpace(vendedorAsig))
                _notif.EnviarAsync(vendedorAsig, "LEAD_ASIGNADO", $"Nuevo lead: {req.Nombre}", $"Empresa: {req.Empresa ?? "—"} · Origen: {req.Origen ?? "—"}", $"/Crm/Pipeline?lead={id}", "INFO", "Prospecto", id);
        }

        return Json(new { ok = true, idProspecto = id });
    }

    [HttpPost("api/{id:int}/estatus"), ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarEstatus(int id, [FromBody] CambioEtapaReq req)
    {
        if (string.IsNullOrWhiteSpace(req.NuevoEstatus))
            return BadRequest(new { ok = false, error = "Estatus requerido." });
        // The prospect is read before the stage change so the trigger can receive the previous
        // status. An unknown id yields an empty previous status and assignee here rather than an
        // error.
        var prev = await _repo.GetAsync(id);
        var anterior = prev?.Estatus ?? "";
        await _avanzado.CambiarEtapaAsync(id, req.NuevoEstatus, Usuario());
        // Not awaited; the previous and new status are passed as extra arguments after the context
        // dictionary.
        _engine.EvaluarTriggerAsync("ETAPA_CAMBIADA", new Dictionary<string, object?> { ["idProspecto"] = id, ["asignadoA"] = prev?.AsignadoA ?? "", ["entidadTipo"] = "Prospecto", ["entidadId"] = id }, anterior, req.NuevoEstatus);
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/eliminar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id) { await _repo.EliminarAsync(id); return Json(new { ok = true }); }

    [HttpPost("api/{id:int}/score"), ValidateAntiForgeryToken]
    public async Task<IActionResult> CalcularScore(int id) => Json(new { ok = true, score = await _scoring.CalcularYGuardarAsync(id) });

    /// <summary>
    /// Returns the count the scoring service reports as recalculated.
    /// </summary>
    [HttpPost("api/scoring/recalcular-todos"), ValidateAntiForgeryToken]
    public async Task<IActionResult> RecalcularTodos() => Json(new { ok = true, recalculados = await _scoring.RecalcularTodosAsync() });

    [HttpGet("api/routing/reglas")]
    public async Task<IActionResult> ListarReglasRouting() => Json(new { ok = true, data = await _routing.ListarReglasAsync() });

    [HttpPost("api/routing/reglas/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarReglaRouting([FromBody] RoutingReglaDto req)
    {
        if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, error = "Nombre requerido." });
        return Json(new { ok = true, id = await _routing.GuardarReglaAsync(req) });
    }

    [HttpPost("api/routing/reglas/{id:int}/eliminar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarReglaRouting(int id) { await _routing.EliminarReglaAsync(id); return Json(new { ok = true }); }

    /// <summary>
    /// Returns whatever seller routing picked, which may be null when no seller was assigned.
    /// </summary>
    [HttpPost("api/{id:int}/asignar-auto"), ValidateAntiForgeryToken]
    public async Task<IActionResult> AsignarAuto(int id) => Json(new { ok = true, asignadoA = await _routing.AsignarAutomaticamenteAsync(id) });

    [HttpGet("api/forecast")]
    public async Task<IActionResult> Forecast([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    {
        // Missing dates default to a window from one month before today to six months after today,
        // and each bound defaults independently of the other.
        var d = desde ?? DateTime.Today.AddMonths(-1); var h = hasta ?? DateTime.Today.AddMonths(6);
        return Json(new { ok = true, data = await _forecast.ForecastPorVendedorAsync(d, h) });
    }

    [HttpGet("api/forecast/usuario/{usuario}")]
    public async Task<IActionResult> ForecastUsuario(string usuario, [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    {
        // This uses the same default window as the all-sellers forecast, limited to the seller
        // named in the route.
        var d = desde ?? DateTime.Today.AddMonths(-1); var h = hasta ?? DateTime.Today.AddMonths(6);
        return Json(new { ok = true, data = await _forecast.ForecastUsuarioAsync(usuario, d, h) });
    }

    [HttpGet("api/forecast/probabilidades")]
    public async Task<IActionResult> Probabilidades() => Json(new { ok = true, data = await _forecast.GetProbabilidadesAsync() });

    [HttpPost("api/forecast/probabilidades/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarProb([FromBody] ProbReq req)
    { await _forecast.GuardarProbabilidadAsync(req.Etapa, req.Probabilidad); return Json(new { ok = true }); }

    [HttpPost("api/bulk"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Bulk([FromBody] BulkAccionReq req)
        => Json(new { ok = true, afectados = await _avanzado.AccionMasivaAsync(req, Usuario()) });

    /// <summary>
    /// This is the JSON body for saving a stage's win probability; Etapa starts as an empty string
    /// and Probabilidad as 0 when the JSON omits them.
    /// </summary>
    public class ProbReq { public string Etapa { get; set; } = ""; public int Probabilidad { get; set; } }
}
