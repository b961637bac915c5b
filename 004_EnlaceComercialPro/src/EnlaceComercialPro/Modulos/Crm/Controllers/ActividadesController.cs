/*
 * Serves the CRM activities page and JSON endpoints, leaving all data work to the injected
 * activities service. Endpoints that name an existing activity first run the visibility check,
 * which lets administrators through and otherwise asks the service about the current user.
 * Endpoints that name a prospect also ask the service whether a non-administrator may act on it. A
 * failed check yields NotFound on the single read and Forbid on writes. Every write is a POST that
 * needs an antiforgery token.
 */
using System.ComponentModel.DataAnnotations;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Actividades;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// Actividades del vendedor: llamar, enviar correo, juntas, tareas y seguimientos por cliente.
/// Visibilidad: un no administrador solo ve e interviene actividades sobre prospectos que atiende.
/// </summary>
[Authorize(Policy = "Crm.Read")]
[Route("Crm/Actividades")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CRM.Actividades", "CRM.Pipeline")]
public class ActividadesController : Controller
{
    private readonly IActividadesService _svc;

    public ActividadesController(IActividadesService svc) => _svc = svc;

    /// <summary>
    /// Yields an empty string when there is no identity or name, and that empty string is what the
    /// service receives as the user.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "";

    /// <summary>Indica si el usuario actual puede ver / intervenir un prospecto (atiende o es administrador).</summary>
    private async Task<bool> PuedeVerAsync(int id)
        => User.Crm().EsAdministrador()
            || await _svc.TieneAccesoAsync(id, Usuario());

    // ----------------
    // Páginas
    // ----------------
    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Trabajo";
        ViewBag.Modulos = "SecondaryNavbar,BootstrapTable,DatePicker,SweetAlert";
        return View();
    }

    // ----------------
    // API
    // ----------------

    /// <summary>Plantillas de actividad.</summary>
    [HttpGet("api/plantillas")]
    public async Task<IActionResult> Plantillas([FromServices] IConfiguracionCrmService cfg)
    {
        // No per-user check runs here, so any caller the class-level policy admits sees the same
        // template list.
        var lista = await cfg.ListarPlantillasActividadAsync(true);
        return Json(new { ok = true, rows = lista });
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar(
        [FromQuery] string? estado, [FromQuery] string? tipo, [FromQuery] int? idProspecto,
        [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
    {
        // Filtering to the user's own records is left to the service. The other filters pass
        // through as given, nulls included.
        var soloMias = !User.Crm().EsAdministrador();
        var data = await _svc.ListarAsync(estado, tipo, idProspecto, desde, hasta, soloMias ? Usuario() : null);
        return Json(new { ok = true, rows = data });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        // Failing visibility returns NotFound, the same as a missing record, so an inaccessible id
        // looks like one that does not exist.
        if (!await PuedeVerAsync(id)) return NotFound();
        var a = await _svc.GetAsync(id);
        return a is null ? NotFound() : Json(new { ok = true, actividad = a });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] ActividadReq req)
    {
        // Checks run in order and only the first failure is reported.
        if (req.IdProspecto <= 0) return BadRequest(new { ok = false, error = "Selecciona un prospecto." });
        if (string.IsNullOrWhiteSpace(req.Tipo)) return BadRequest(new { ok = false, error = "Selecciona el tipo de actividad." });
        // An omitted date binds to the type's default and is rejected here.
        if (req.FechaProgramada == default) return BadRequest(new { ok = false, error = "Indica la fecha programada." });

        // Edición: requiere poder ver la actividad. En todo caso, el prospecto debe ser suyo.
        if (req.IdActividad is > 0 && !await PuedeVerAsync(req.IdActividad.Value))
            return Forbid();
        // On an edit both checks apply, so an activity the user can see still cannot be saved
        // against a prospect the user does not handle.
        if (!User.Crm().EsAdministrador() && !await _svc.PuedeSobreProspectoAsync(req.IdProspecto, Usuario()))
            return Forbid();

        var idActividad = await _svc.GuardarAsync(req, Usuario());
        return Json(new { ok = true, idActividad });
    }

    [HttpPost("api/{id:int}/completar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Completar(int id, [FromBody] CompletarActividadReq? req = null)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        // req is null when no body is sent and is passed on as null. The id the service returns is
        // sent back as idNueva.
        var idNueva = await _svc.CompletarAsync(id, req, Usuario());
        return Json(new { ok = true, idNueva });
    }

    [HttpPost("api/{id:int}/reabrir")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Reabrir(int id)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        await _svc.ReabrirAsync(id);
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/posponer")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Posponer(int id, [FromQuery] int dias = 1)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        // Out-of-range values are pulled into 1 to 365 rather than rejected: 0 or -5 become 1, and
        // 1000 becomes 365.
        dias = Math.Clamp(dias, 1, 365);
        await _svc.PosponerAsync(id, dias);
        return Json(new { ok = true });
    }

    /// <summary>Aplica una plantilla de actividad al prospecto y devuelve el id de la actividad creada.</summary>
    [HttpPost("api/aplicar-plantilla")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> AplicarPlantilla([FromBody] AplicarPlantillaActividadReq req)
    {
        // Both ids must be positive before any access check runs.
        if (req.IdProspecto <= 0 || req.IdPlantilla <= 0)
            return BadRequest(new { ok = false, error = "Indica el prospecto y la plantillas." });
        if (!User.Crm().EsAdministrador() && !await _svc.PuedeSobreProspectoAsync(req.IdProspecto, Usuario()))
            return Forbid();
        try
        {
            var idActividad = await _svc.AplicarPlantillaAsync(req.IdProspecto, req.IdPlantilla, Usuario());
            return Json(new { ok = true, idActividad });
        }
        catch (ArgumentException ex)
        {
            // Only ArgumentException becomes a 400 carrying its message; any other exception
            // propagates.
            return BadRequest(new { ok = false, error = ex.Message });
        }
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        // Deletion uses the same visibility check as viewing, with no further permission test.
        if (!await PuedeVerAsync(id)) return Forbid();
        await _svc.EliminarAsync(id);
        return Json(new { ok = true });
    }
}
