/*
 * Serves the landing-page views and a JSON API over ILandingPageService, passing the value from
 * Emp() as the company argument of every service call. Reads rely only on the class-level
 * attributes. Each write action also checks TieneFuncion and needs an antiforgery token, then
 * returns { ok, ... } JSON or a 400 carrying an error.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Marketing.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Marketing.Controllers;

/// <summary>
/// Constructor de landing pages.
/// </summary>
[Route("Crm/Landings")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CrmConfiguracion.Landings")]
[Authorize(Policy = "Crm.ConfiguracionRead")]
public class LandingsController : Controller
{
    private readonly ILandingPageService _svc;
    public LandingsController(ILandingPageService svc) { _svc = svc; }

    /// <summary>
    /// Falls back to "sistema" when the identity has no name, so GuardarAsync always receives an
    /// author string.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "sistema";
    /// <summary>
    /// A missing HttpContext or any exception from NivelActual yields null, which is passed on to
    /// the service instead of failing the request.
    /// </summary>
    private string? Emp() { try { return HttpContext?.NivelActual(); } catch { return null; } }

    [HttpGet("")]
    public IActionResult Index() => View("~/Modulos/Marketing/Views/Landings/Index.cshtml");

    [HttpGet("editor")]
    public IActionResult Editor() => View("~/Modulos/Marketing/Views/Landings/Editor.cshtml");

    [HttpGet("api/list")]
    public async Task<IActionResult> Listar()
        => Json(new { ok = true, rows = await _svc.ListarAsync(Emp()) });

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var l = await _svc.GetAsync(id, Emp());
        // A null result from GetAsync becomes a 404 with the same ok/error JSON shape.
        if (l == null) return NotFound(new { ok = false, error = "No encontrada." });
        return Json(new { ok = true, landing = l });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] LandingPage req)
    {
        if ((!User.TieneFuncion(Funciones.CRM_CONFIG_LANDINGS))) return Forbid();
        // Only the name is checked here, and any error message from GuardarAsync is returned in
        // the 400.
        if (req == null || string.IsNullOrWhiteSpace(req.Nombre))
            return BadRequest(new { ok = false, error = "Nombre obligatorio." });
        var (ok, msg, id) = await _svc.GuardarAsync(req, Emp(), Usuario());
        return ok ? Json(new { ok = true, id }) : BadRequest(new { ok = false, error = msg });
    }

    /// <summary>Guarda el diseño (Html/Css) de una landing.</summary>
    public class DisenoReq { public string? Html { get; set; } public string? Css { get; set; } }
    [HttpPost("api/{id:int}/diseno")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Diseno(int id, [FromBody] DisenoReq req)
    {
        if ((!User.TieneFuncion(Funciones.CRM_CONFIG_LANDINGS))) return Forbid();
        // A missing body sends null Html and Css to the service. A false result becomes a generic
        // 400.
        var ok = await _svc.GuardarDisenoAsync(id, Emp(), req?.Html, req?.Css);
        return ok ? Json(new { ok = true }) : BadRequest(new { ok = false, error = "No se pudo guardar el diseño." });
    }

    public class PublicarReq { public bool Publicar { get; set; } }
    [HttpPost("api/{id:int}/publicar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Publicar(int id, [FromBody] PublicarReq req)
    {
        if ((!User.TieneFuncion(Funciones.CRM_CONFIG_LANDINGS))) return Forbid();
        // A missing body defaults to publishing, so only an explicit false unpublishes. The
        // response is ok whatever the service does.
        await _svc.PublicarAsync(id, Emp(), req?.Publicar ?? true);
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        if ((!User.TieneFuncion(Funciones.CRM_CONFIG_LANDINGS))) return Forbid();
        await _svc.EliminarAsync(id, Emp());
        return Json(new { ok = true });
    }
}
