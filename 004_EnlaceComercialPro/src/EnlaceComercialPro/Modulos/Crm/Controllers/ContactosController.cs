/*
 * Serves the contacts page and a JSON API under Crm/Contactos, handing data work and access checks
 * to the injected service. Reads pass the caller's name so the service can scope results. Writes
 * require an antiforgery token and must pass the service's access checks before any change is
 * made.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Contactos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

[Authorize(Policy = "Crm.Read")]
[Route("Crm/Contactos")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CRM.Contactos")]
public class ContactosController : Controller
{
    private readonly IContactosService _svc;

    public ContactosController(IContactosService svc) { _svc = svc; }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Contactos";
        ViewBag.Pagina = "CRM/Contactos";
        return View("~/Views/Crm/Contactos/Index.cshtml");
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] string? texto, [FromQuery] int? idEmpresa, [FromQuery] int? idProspecto)
    {
        // Null filters are passed through unchanged, and the service decides what they mean.
        var rows = await _svc.ListarAsync(texto, idEmpresa, idProspecto, User.Identity?.Name);
        return Json(new { ok = true, rows });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var item = await _svc.GetAsync(id, User.Identity?.Name);
        // A null result from the service yields a bare 404 with no JSON body.
        if (item == null) return NotFound();
        return Json(new { ok = true, contacto = item });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] ContactoReq req)
    {
        if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, error = "El nombre es obligatorio." });
        // Ids of zero or below are treated as absent. For example, IdEmpresa 0 with IdProspecto -1
        // becomes null and null, so the request fails the check below.
        if (req.IdEmpresa <= 0) req.IdEmpresa = null;
        if (req.IdProspecto <= 0) req.IdProspecto = null;
        if (req.IdEmpresa == null && req.IdProspecto == null)
            return BadRequest(new { ok = false, error = "Debe referenciar a una empresa o a un prospecto." });

        // Scope server (IDOR): autoridad sobre empresa/prospecto destino.
        var u = User.Identity?.Name;
        // The target company or prospect is checked first. On an edit, the existing contact is
        // checked too, so reassigning a contact needs access to both the old and new records. A
        // failure on the existing contact returns Forbid, with no JSON error body.
        if (!await _svc.PuedeSobreDestinoAsync(req.IdEmpresa, req.IdProspecto, u))
            return StatusCode(403, new { ok = false, error = "No tiene acceso sobre la empresa o prospecto destino." });
        // Si edita un contacto existente: además debe poder sobre éste.
        if (req.IdContacto.HasValue && req.IdContacto.Value > 0
            && !await _svc.PuedeSobreContactoAsync(req.IdContacto.Value, u))
            return Forbid();

        var id = await _svc.GuardarAsync(req);
        return Json(new { ok = true, idContacto = id });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        // Access is checked before deletion, so an unknown or out-of-scope id is refused.
        if (!await _svc.PuedeSobreContactoAsync(id, User.Identity?.Name)) return Forbid();
        await _svc.EliminarAsync(id);
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/principal")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> MarcarPrincipal(int id)
    {
        if (!await _svc.PuedeSobreContactoAsync(id, User.Identity?.Name)) return Forbid();
        await _svc.MarcarPrincipalAsync(id);
        return Json(new { ok = true });
    }
}
