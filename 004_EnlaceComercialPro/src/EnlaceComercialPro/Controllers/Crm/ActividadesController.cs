/*
 * Serves the signed-in CRM activities screen and its JSON API. A page route returns the view, and
 * the api routes list, fetch, save, delete, complete and reopen activities, or apply a checklist
 * template. Each route hands its work to the injected activities service. Every POST requires an
 * antiforgery token. Save and template application also pass the author name from Usuario().
 * Responses share the { ok, ... } shape, and validation failures return 400 with a msg.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Actividades;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Actividades")]
public class ActividadesController : Controller
{
    private readonly IActividadesService _svc;
    public ActividadesController(IActividadesService svc) { _svc = svc; }

    /// <summary>
    /// Author name handed to the service on writes; falls back to "Sistema" when Identity or its
    /// Name is null.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "Sistema";

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Actividades";
        ViewBag.SubMenu = "CrmActividades";
        return View("~/Views/Crm/Actividades/Index.cshtml");
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar(
        [FromQuery] string? estado, [FromQuery] string? tipo,
        [FromQuery] int? idProspecto, [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    {
        // All five filters are forwarded as they arrive, nulls included, so how an absent filter
        // is treated is decided by the service.
        var data = await _svc.ListarAsync(estado, tipo, idProspecto, desde, hasta);
        return Json(new { ok = true, data });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var data = await _svc.GetAsync(id);
        // A null from the service becomes a bare 404 with no { ok } body.
        if (data == null) return NotFound();
        return Json(new { ok = true, data });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] ActividadReq req)
    {
        // Checked before the service runs: an IdProspecto of 0 or below, or a blank Tipo, returns
        // 400 and nothing is saved.
        if (req.IdProspecto <= 0) return BadRequest(new { ok = false, msg = "Prospecto requerido." });
        if (string.IsNullOrWhiteSpace(req.Tipo)) return BadRequest(new { ok = false, msg = "Tipo requerido." });
        var id = await _svc.GuardarAsync(req, Usuario());
        return Json(new { ok = true, id });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        // No existence check here: ok=true is returned whenever the service call finishes without
        // throwing, and the same holds for Completar and Reabrir.
        await _svc.EliminarAsync(id);
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/completar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Completar(int id)
    {
        await _svc.CompletarAsync(id);
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/reabrir")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Reabrir(int id)
    {
        await _svc.ReabrirAsync(id);
        return Json(new { ok = true });
    }

    /// <summary>Aplica una plantilla de checklist a un prospecto (crea N actividades GESTION).</summary>
    [HttpPost("api/aplicar-plantilla")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> AplicarPlantilla([FromBody] AplicarPlantillaActividadReq req)
    {
        // Both ids must be positive; for example IdPlantilla 0 gives 400 before the service is
        // touched.
        if (req.IdProspecto <= 0 || req.IdPlantilla <= 0)
            return BadRequest(new { ok = false, msg = "Prospecto y plantilla requeridos." });
        try
        {
            // The service returns how many activities it created, sent back as creadas.
            var count = await _svc.AplicarPlantillaAsync(req.IdProspecto, req.IdPlantilla, Usuario());
            return Json(new { ok = true, creadas = count });
        }
        catch (ArgumentException ex)
        {
            // Only ArgumentException is turned into 400 with its message; any other exception
            // propagates.
            return BadRequest(new { ok = false, msg = ex.Message });
        }
    }
}
