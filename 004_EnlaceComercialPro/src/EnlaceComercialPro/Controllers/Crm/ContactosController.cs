/*
 * Serves the contacts page and a JSON API to list, fetch, save, delete and mark contacts as
 * principal, delegating every operation to the contacts service. Before a save reaches the
 * service, the request must have a name and a link to a company or a prospect.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services.Crm.Contactos;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Contactos")]
public class ContactosController : Controller
{
    private readonly IContactosService _svc;

    public ContactosController(IContactosService svc)
    {
        _svc = svc;
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Contactos";
        ViewBag.SubMenu = "CrmContactos";
        return View("~/Views/Crm/Contactos/Index.cshtml");
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar(
        [FromQuery] string? texto,
        [FromQuery] int? idEmpresa,
        [FromQuery] int? idProspecto)
    {
        // All three filters are optional and are passed through as given, null when absent.
        var data = await _svc.ListarAsync(texto, idEmpresa, idProspecto);
        return Json(new { ok = true, data });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var d = await _svc.GetAsync(id);
        // A missing contact yields a bare 404 with no JSON body, unlike the 400 replies, which
        // carry ok and message.
        if (d == null) return NotFound();
        return Json(new { ok = true, data = d });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] ContactoReq req)
    {
        if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, message = "Nombre requerido." });
        // Either link is enough and both may be set; only a request with neither is rejected.
        if (req.IdEmpresa == null && req.IdProspecto == null)
            return BadRequest(new { ok = false, message = "Debe vincularse a una Empresa o un Prospecto." });
        var id = await _svc.GuardarAsync(req);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        await _svc.EliminarAsync(id);
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/principal")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> MarcarPrincipal(int id)
    {
        // Any effect on other contacts is decided by the service.
        await _svc.MarcarPrincipalAsync(id);
        return Json(new { ok = true });
    }
}
