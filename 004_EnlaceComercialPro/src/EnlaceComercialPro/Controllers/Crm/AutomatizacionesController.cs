/*
 * Serves the automations page and a JSON API under Crm/Automatizaciones for listing, saving and
 * deleting automation rules and for reading a rule's log, each action handing straight off to the
 * injected engine service. Every action needs an authenticated user, and the POST actions also
 * require an anti-forgery token.
 */
using System.Threading.Tasks;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Automatizacion;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Automatizaciones")]
public class AutomatizacionesController : Controller
{
    private readonly IAutomationEngineService _engine;
    public AutomatizacionesController(IAutomationEngineService engine) { _engine = engine; }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewBag.SubMenu = "CrmAutomatizaciones"; ViewData["Title"] = "Automatizaciones";
        return View("~/Views/Crm/Automatizaciones/Index.cshtml");
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar() => Json(new { ok = true, data = await _engine.ListarAsync() });

    [HttpPost("api/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] AutomatizacionDto req)
    {
        // A save is rejected with 400 when the name or the trigger type is empty or whitespace
        // only; any other checks are left to the engine.
        if (string.IsNullOrWhiteSpace(req.Nombre) || string.IsNullOrWhiteSpace(req.Trigger_Tipo))
            return BadRequest(new { ok = false, error = "Nombre y trigger requeridos." });
        return Json(new { ok = true, id = await _engine.GuardarAsync(req) });
    }

    [HttpPost("api/{id:int}/eliminar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id) { await _engine.EliminarAsync(id); return Json(new { ok = true }); }

    /// <summary>
    /// limit defaults to 100 when the query string omits it, and it is passed to the engine
    /// unchanged with no bound applied here.
    /// </summary>
    [HttpGet("api/{id:int}/log")]
    public async Task<IActionResult> Log(int id, [FromQuery] int limit = 100)
        => Json(new { ok = true, data = await _engine.LogAsync(id, limit) });
}
