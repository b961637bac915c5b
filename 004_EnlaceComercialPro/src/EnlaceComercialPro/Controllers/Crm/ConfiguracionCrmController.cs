/*
 * Serves the CRM configuration page and a JSON API for its catalogs. The catalogs are pipeline
 * stages, closing reasons, activity templates and policy types, each with list, save and delete
 * endpoints, plus a read-only list of licensed products. Every action hands straight to the
 * injected configuration service. The controller only checks required fields and ranges before
 * saves, so any other rule is left to the service. Successful calls return ok set to true with
 * either data or the saved id; failed checks return 400 with ok false and a message.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services.Crm.Configuracion;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Controllers.Crm;

/// <summary>
/// Every action requires an authenticated user, and routes below are relative to Crm/Configuracion,
/// so the stage list is served at Crm/Configuracion/api/etapas.
/// </summary>
[Authorize]
[Route("Crm/Configuracion")]
public class ConfiguracionCrmController : Controller
{
    private readonly IConfiguracionCrmService _svc;

    public ConfiguracionCrmController(IConfiguracionCrmService svc)
    {
        _svc = svc;
    }

    // ===== VISTAS =====
    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Configuración CRM";
        ViewBag.SubMenu = "CrmConfiguracion";
        // An explicit view path is used, so the view is found under Views/Crm/Configuracion rather
        // than by the default lookup on the controller name.
        return View("~/Views/Crm/Configuracion/Index.cshtml");
    }

    // ===== ETAPAS CRM =====
    [HttpGet("api/etapas")]
    public async Task<IActionResult> ListarEtapas([FromQuery] bool soloActivas = true)
    {
        // soloActivas defaults to true when the query omits it, so callers must pass
        // soloActivas=false to also get inactive stages.
        var data = await _svc.ListarEtapasAsync(soloActivas);
        return Json(new { ok = true, data });
    }

    /// <summary>
    /// The POST endpoints in this controller reject requests without a valid antiforgery token, so
    /// the page's scripts must send one with each JSON body.
    /// </summary>
    [HttpPost("api/etapas/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarEtapa([FromBody] EtapaCrmDto e)
    {
        if (string.IsNullOrWhiteSpace(e.Nombre)) return BadRequest(new { ok = false, message = "Nombre requerido." });
        // Both bounds are inclusive: 0 and 100 pass, while -1 or 101 return 400 before the service
        // is called.
        if (e.Probabilidad < 0 || e.Probabilidad > 100) return BadRequest(new { ok = false, message = "Probabilidad entre 0 y 100." });
        var id = await _svc.GuardarEtapaAsync(e);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/etapas/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarEtapa(int id)
    {
        // The reply does not depend on whether the id existed, only on the service call finishing.
        // A non-integer id fails the route constraint and never reaches this action.
        await _svc.EliminarEtapaAsync(id);
        return Json(new { ok = true });
    }

    // ===== MOTIVOS DE CIERRE =====
    [HttpGet("api/motivos")]
    public async Task<IActionResult> ListarMotivos([FromQuery] string? tipo, [FromQuery] bool soloActivos = true)
    {
        // tipo is passed through unchanged, and is null when the query omits it.
        var data = await _svc.ListarMotivosAsync(tipo, soloActivos);
        return Json(new { ok = true, data });
    }

    [HttpPost("api/motivos/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarMotivo([FromBody] MotivoCierreDto m)
    {
        if (string.IsNullOrWhiteSpace(m.Nombre)) return BadRequest(new { ok = false, message = "Nombre requerido." });
        // The comparison is exact and case-sensitive, so "ganada" or a null Tipo is rejected with
        // 400.
        if (m.Tipo != "GANADA" && m.Tipo != "PERDIDA") return BadRequest(new { ok = false, message = "Tipo debe ser GANADA o PERDIDA." });
        var id = await _svc.GuardarMotivoAsync(m);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/motivos/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarMotivo(int id)
    {
        await _svc.EliminarMotivoAsync(id);
        return Json(new { ok = true });
    }

    // ===== PLANTILLAS DE ACTIVIDAD =====
    [HttpGet("api/plantillas-actividad")]
    public async Task<IActionResult> ListarPlantillas([FromQuery] bool soloActivas = true)
    {
        var data = await _svc.ListarPlantillasActividadAsync(soloActivas);
        return Json(new { ok = true, data });
    }

    [HttpPost("api/plantillas-actividad/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarPlantilla([FromBody] PlantillaActividadDto p)
    {
        if (string.IsNullOrWhiteSpace(p.Nombre)) return BadRequest(new { ok = false, message = "Nombre requerido." });
        var id = await _svc.GuardarPlantillaActividadAsync(p);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/plantillas-actividad/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarPlantilla(int id)
    {
        await _svc.EliminarPlantillaActividadAsync(id);
        return Json(new { ok = true });
    }

    // ===== TIPOS DE PÓLIZA =====
    [HttpGet("api/tipos-poliza")]
    public async Task<IActionResult> ListarTiposPoliza([FromQuery] bool soloActivos = true)
    {
        var data = await _svc.ListarTiposPolizaAsync(soloActivos);
        return Json(new { ok = true, data });
    }

    [HttpPost("api/tipos-poliza/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarTipoPoliza([FromBody] TipoPolizaDto t)
    {
        if (string.IsNullOrWhiteSpace(t.Codigo)) return BadRequest(new { ok = false, message = "Código requerido." });
        if (string.IsNullOrWhiteSpace(t.Nombre)) return BadRequest(new { ok = false, message = "Nombre requerido." });
        var id = await _svc.GuardarTipoPolizaAsync(t);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/tipos-poliza/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarTipoPoliza(int id)
    {
        await _svc.EliminarTipoPolizaAsync(id);
        return Json(new { ok = true });
    }

    // ===== PRODUCTOS CON LICENCIAS =====
    [HttpGet("api/productos-licencias")]
    public async Task<IActionResult> ListarProductosLicencias()
    {
        // This endpoint takes no filters and has no save or delete counterpart here, so this
        // catalog is read-only through this controller.
        var data = await _svc.ListarProductosLicenciaAsync();
        return Json(new { ok = true, data });
    }
}
