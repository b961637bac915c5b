/*
 * Exposes a campaign page and JSON endpoints under Crm/CampanasWa, each passing its request
 * directly to the injected campaign service. The class attributes require the configuration-read
 * policy, the active CRM module and the campaign permission for every action, and each POST also
 * needs an antiforgery token. Saving creates or updates depending on the id, and sending is queued
 * and answered with 202.
 */
using EnlaceComercialPro.Modulos.Marketing.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Marketing.Controllers;

[Route("Crm/CampanasWa")]
[Authorize(Policy = "Crm.ConfiguracionRead")]
[Filters.ModuloActivo("MOD_CRM")]
[Filters.RequiresPermission("CrmConfiguracion.CampanasWa")]
public class CampanasWaController : Controller
{
    private readonly IWhatsAppCampanasService _svc;
    public CampanasWaController(IWhatsAppCampanasService svc) { _svc = svc; }

    /// <summary>
    /// Falls back to "admin" when the identity has no name; this value is recorded as creator on
    /// create and as sender on send.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "admin";

    [HttpGet("")]
    public IActionResult Index() => View("~/Modulos/Marketing/Views/Campanas/Index.cshtml");

    [HttpGet("api/list")]
    public async Task<IActionResult> Listar() => Json(new { ok = true, rows = await _svc.ListarAsync() });

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var c = await _svc.GetAsync(id);
        return c == null ? NotFound(new { ok = false, error = "No existe" }) : Json(new { ok = true, campana = c });
    }

    [HttpPost("api/{id:int}/conteo")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Conteo(int id)
    {
        var c = await _svc.GetAsync(id);
        if (c == null) return NotFound(new { ok = false, error = "No existe" });
        // A stored campaign without a filter previews with an empty FiltroSegmento rather than
        // failing.
        return Json(new { ok = true, preview = await _svc.PrevisualizarAsync(c.Filtro ?? new FiltroSegmento()) });
    }

    [HttpPost("api/preview")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Preview([FromBody] FiltroSegmento filtro)
        => Json(new { ok = true, preview = await _svc.PrevisualizarAsync(filtro ?? new()) });

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] WaCampanaDto req)
    {
        if (req == null || string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, error = "Nombre obligatorio" });
        if (string.IsNullOrWhiteSpace(req.Plantilla)) return BadRequest(new { ok = false, error = "Plantilla obligatoria" });
        // An IdCampana above zero updates and echoes the request's id; zero or negative creates
        // and returns the service's new id.
        if (req.IdCampana > 0) { await _svc.ActualizarAsync(req); return Json(new { ok = true, idCampana = req.IdCampana }); }
        return Json(new { ok = true, idCampana = await _svc.CrearAsync(req, Usuario()) });
    }

    [HttpPost("api/{id:int}/enviar")]
    [ValidateAntiForgeryToken]
    [EnableRateLimiting("UploadPolicy")]
    public async Task<IActionResult> Enviar(int id)
    {
        // The role is checked inside the action, so users without Administrador pass every
        // class-level attribute and only get 403 here.
        if (!User.IsInRole("Administrador")) return Forbid();
        var res = await _svc.EnviarAsync(id, Usuario());
        return res.Ok ? StatusCode(202, new { ok = true, encolada = true, mensaje = "Campaña en cola: se está enviando en segundo plano" })
                      : BadRequest(new { ok = false, error = res.Error });
    }

    /// <summary>
    /// Unlike Get and Conteo, no existence check is made; the service's result is returned as is.
    /// </summary>
    [HttpGet("api/{id:int}/reporte")]
    public async Task<IActionResult> Reporte(int id)
        => Json(new { ok = true, reporte = await _svc.ReporteAsync(id) });
}
