/*
 * Serves the cadence admin page and its JSON API. Each action validates or normalizes its input,
 * hands the work to the injected ICadenciaAdminService, and wraps the result as JSON with ok plus
 * rows or a new id. Failed checks return a 400 with ok false and an error message. Steps and
 * enrollments refer to a cadence by IdCadencia, which the controller only checks is positive.
 * Writes are POSTs that require an antiforgery token, and saves and enrollments pass along the
 * acting user's name.
 */
using System;
using System.Security.Claims;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Crm.Servicios.Cadencias;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// These class-level attributes guard every action. The two enrollment-listing and status actions
/// additionally require the Crm.Alcance claim with value All.
/// </summary>
[Authorize(Policy = "Crm.ConfiguracionRead")]
[Route("Crm/Cadencias")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CrmConfiguracion.General")]
public class CadenciasController : Controller
{
    private readonly ICadenciaAdminService _svc;

    public CadenciasController(ICadenciaAdminService svc)
    {
        _svc = svc;
    }

    /// <summary>
    /// Falls back to "sistema" when the identity has no name, so the service always receives a
    /// non-null user string.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "sistema";

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["ActivePage"] = "crm-cadencias";
        ViewBag.NavGroup = "CRM";
        // The absolute view path bypasses the default lookup by controller name.
        return View("~/Modulos/Crm/Views/Cadencias/Index.cshtml");
    }

    // ---------------- CADENCIAS ----------------

    [HttpGet("api/cadencias")]
    public async Task<IActionResult> ListarCadencias([FromQuery] bool soloActivas = false)
    {
        var lista = await _svc.ListarCadenciasAsync(soloActivas);
        return Json(new { ok = true, rows = lista });
    }

    [HttpPost("api/cadencias/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarCadencia([FromBody] CadenciaDto c)
    {
        // Only Nombre is required. It is trimmed before saving, and an empty Tipo defaults to
        // PROSPECTO.
        if (c == null || string.IsNullOrWhiteSpace(c.Nombre))
            return BadRequest(new { ok = false, error = "Nombre requerido." });
        c.Nombre = c.Nombre.Trim();
        if (string.IsNullOrWhiteSpace(c.Tipo)) c.Tipo = "PROSPECTO";
        int id = await _svc.GuardarCadenciaAsync(c, Usuario());
        return Json(new { ok = true, idCadencia = id });
    }

    [HttpPost("api/cadencias/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarCadencia(int id)
    {
        // The controller returns ok true without checking that the id exists. Any outcome depends
        // on the service.
        await _svc.EliminarCadenciaAsync(id);
        return Json(new { ok = true });
    }

    // ---------------- PASOS ----------------

    [HttpGet("api/cadencias/{idCadencia:int}/pasos")]
    public async Task<IActionResult> ListarPasos(int idCadencia)
    {
        var lista = await _svc.ListarPasosAsync(idCadencia);
        return Json(new { ok = true, rows = lista });
    }

    [HttpPost("api/pasos/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarPaso([FromBody] CadenciaPasoDto p)
    {
        if (p == null || p.IdCadencia <= 0)
            return BadRequest(new { ok = false, error = "IdCadencia requerido." });
        // Normalizing before the whitelist check lets " email " become EMAIL and pass. A null
        // TipoAccion becomes an empty string and is rejected.
        p.TipoAccion = (p.TipoAccion ?? "").Trim().ToUpperInvariant();
        string[] permitidos = { "EMAIL", "TAREA_FOLLOWUP", "WHATSAPP", "LLAMADA", "NOTA", "ABRITAS_WA" };
        if (Array.IndexOf(permitidos, p.TipoAccion) < 0)
            return BadRequest(new { ok = false, error = "TipoAccion inválido." });
        // Out-of-range values are clamped rather than rejected. For example, DiasOffset -3 is
        // saved as 0 and Orden 0 as 1.
        if (p.DiasOffset < 0) p.DiasOffset = 0;
        if (p.Orden <= 0) p.Orden = 1;
        int id = await _svc.GuardarPasoAsync(p);
        return Json(new { ok = true, idPaso = id });
    }

    [HttpPost("api/pasos/{idPaso:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarPaso(int idPaso)
    {
        await _svc.EliminarPasoAsync(idPaso);
        return Json(new { ok = true });
    }

    // ---------------- INSCRIPCIONES ----------------

    [HttpGet("api/inscripciones")]
    public async Task<IActionResult> ListarInscripciones([FromQuery] int? idCadencia)
    {
        // Holding the read policy is not enough here. Without the Crm.Alcance=All claim, Forbid
        // ends the request before the service is called.
        if (!User.HasClaim("Crm.Alcance", "All"))
            return Forbid();
        var lista = await _svc.ListarInscripcionesAsync(idCadencia);
        return Json(new { ok = true, rows = lista });
    }

    [HttpPost("api/inscribir")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Inscribir([FromBody] InscribirCadenciaReq req)
    {
        if (req == null || req.IdCadencia <= 0 || req.IdProspecto <= 0)
            return BadRequest(new { ok = false, error = "IdCadencia e IdProspecto requeridos." });
        // The service reports failure as a tuple, and its error text is returned unchanged in the
        // 400 body.
        var (ok, error) = await _svc.InscribirAsync(req.IdCadencia, req.IdProspecto, Usuario());
        if (!ok) return BadRequest(new { ok = false, error });
        return Json(new { ok = true });
    }

    [HttpPost("api/inscripciones/{id:int}/estado")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarEstadoInscripcion(int id, [FromQuery] string estado)
    {
        if (!User.HasClaim("Crm.Alcance", "All"))
            return Forbid();
        string[] validos = { "ACTIVO", "PAUSADO", "TERMINADO", "CANCELADO" };
        // The estado value comes from the query string, not the body. It is normalized the same
        // way as TipoAccion, so "pausado" becomes PAUSADO.
        estado = (estado ?? "").Trim().ToUpperInvariant();
        if (Array.IndexOf(validos, estado) < 0)
            return BadRequest(new { ok = false, error = "Estado inválido." });
        await _svc.CambiarEstadoInscripcionAsync(id, estado);
        return Json(new { ok = true });
    }

    [HttpGet("api/prospectos")]
    public async Task<IActionResult> BuscarProspectos([FromQuery] string? q)
    {
        // Managers see every prospect; anyone else only those of their own filter (FiltroDuenoCrm).
        var lista = await _svc.BuscarProspectosAsync(q, User.FiltroDuenoCrm());
        return Json(new { ok = true, rows = lista });
    }
}
