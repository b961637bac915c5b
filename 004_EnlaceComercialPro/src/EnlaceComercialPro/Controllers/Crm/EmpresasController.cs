/*
 * Serves the CRM's companies to authenticated users through two server-rendered pages and a JSON
 * API. The API lists, reads, saves and deletes through IEmpresasRepository, runs a sync action,
 * and offers 360° endpoints (hierarchy, team, timeline, extras) backed by IEmpresas360Service.
 * POST actions require an antiforgery token, and saves and sync pass the current user name along.
 * A vCard download is built from a single company read through the repository.
 */
using System.Text;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Empresas;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Empresas")]
public class EmpresasController : Controller
{
    private readonly IEmpresasRepository _repo;
    private readonly IEmpresas360Service _avanzado;

    public EmpresasController(IEmpresasRepository repo, IEmpresas360Service avanzado)
    {
        _repo = repo;
        _avanzado = avanzado;
    }

    /// <summary>
    /// Falls back to "Sistema" when the request identity has no name; this value is the acting user
    /// passed to GuardarAsync and the sync service.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "Sistema";

    // GET — Universo 360° principal.
    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Empresas 360°";
        ViewBag.SubMenu = "CrmEmpresas";
        return View();
    }

    // GET — Vista 360° de UNA empresa específica.
    [HttpGet("vista360/{id:int}")]
    public async Task<IActionResult> Vista360(int id)
    {
        var data = await _repo.GetVista360Async(id);
        // For an unknown id the repository result comes back with a null Empresa, and that case
        // becomes a 404.
        if (data.Empresa == null) return NotFound();
        ViewData["Title"] = "Empresa: " + data.Empresa.RazonSocial;
        return View(data);
    }

    // -------- API JSON --------
    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar(
        [FromQuery] string? texto, [FromQuery] string? sector, [FromQuery] string? estatus)
    {
        // All three filters are optional and are passed on as received, or null when absent from
        // the query.
        var lista = await _repo.ListarAsync(texto, sector, estatus);
        return Json(new { ok = true, data = lista });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var e = await _repo.GetAsync(id);
        if (e == null) return NotFound();
        return Json(new { ok = true, data = e });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] EmpresaReq req)
    {
        // RazonSocial is the one field checked here; the id returned by the repository is echoed
        // to the client.
        if (string.IsNullOrWhiteSpace(req.RazonSocial))
            return BadRequest(new { ok = false, error = "Razón social requerida." });
        var id = await _repo.GuardarAsync(req, Usuario());
        return Json(new { ok = true, id });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        await _repo.EliminarAsync(id);
        return Json(new { ok = true });
    }

    [HttpPost("api/sincronizar-lorlerel")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SincronizarLorlerel([FromServices] IEmpresasSyncService sync)
    {
        // The sync service is injected per call through FromServices, not the constructor. A
        // result with Error set becomes a 400 that still carries the whole result in data.
        var r = await sync.SincronizarDesdeLorlerelAsync(Usuario());
        if (r.Error != null)
            return BadRequest(new { ok = false, error = r.Error, data = r });
        return Json(new { ok = true, data = r });
    }

    // -------- API 360° AVANZADO (jerarquía, team, timeline, vCard, extras) --------

    [HttpGet("api/{id:int}/jerarquia")]
    public async Task<IActionResult> GetJerarquia(int id)
    {
        var arbol = await _avanzado.GetJerarquiaCompletaAsync(id);
        return Json(new { ok = true, data = arbol });
    }

    [HttpGet("api/{id:int}/padres-disponibles")]
    public async Task<IActionResult> PadresDisponibles(int id)
    {
        var lista = await _avanzado.GetEmpresasDisponiblesParaPadreAsync(id);
        return Json(new { ok = true, data = lista });
    }

    [HttpPost("api/{id:int}/cambiar-padre")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarPadre(int id, [FromBody] CambiarPadreReq req)
    {
        try
        {
            // An ArgumentException from the service becomes a 400 with its message; any other
            // exception is not caught here.
            await _avanzado.CambiarPadreAsync(id, req.IdEmpresaPadre);
            return Json(new { ok = true });
        }
        catch (ArgumentException ex)
        {
            return BadRequest(new { ok = false, error = ex.Message });
        }
    }

    [HttpGet("api/{id:int}/team")]
    public async Task<IActionResult> GetTeam(int id)
    {
        var team = await _avanzado.ListarTeamAsync(id);
        return Json(new { ok = true, data = team });
    }

    [HttpPost("api/{id:int}/team/agregar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> AgregarMiembro(int id, [FromBody] AgregarMiembroTeamReq req)
    {
        // A blank Usuario is rejected before reaching the service; on success the id of the new
        // team relation is returned.
        if (string.IsNullOrWhiteSpace(req.Usuario))
            return BadRequest(new { ok = false, error = "Usuario requerido." });
        var idRel = await _avanzado.AgregarMiembroAsync(id, req);
        return Json(new { ok = true, id = idRel });
    }

    [HttpPost("api/team/{idMiembro:int}/quitar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> QuitarMiembro(int idMiembro)
    {
        // Removal is addressed by the team member's own id, not by the company id.
        await _avanzado.QuitarMiembroAsync(idMiembro);
        return Json(new { ok = true });
    }

    [HttpGet("api/{id:int}/timeline")]
    public async Task<IActionResult> GetTimeline(int id, [FromQuery] int limite = 100)
    {
        // limite defaults to 100 when the query omits it and is passed to the service unchanged.
        var lista = await _avanzado.GetTimelineAsync(id, limite);
        return Json(new { ok = true, data = lista });
    }

    [HttpGet("api/{id:int}/extras")]
    public async Task<IActionResult> GetExtras(int id)
    {
        var x = await _avanzado.GetExtrasAsync(id);
        return Json(new { ok = true, data = x });
    }

    [HttpPost("api/{id:int}/extras")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ActualizarExtras(int id, [FromBody] ActualizarExtrasEmpresaReq req)
    {
        await _avanzado.ActualizarExtrasAsync(id, req);
        return Json(new { ok = true });
    }

    // GET — Exporta la empresa como vCard 3.0 para importar al celular/Outlook.
    [HttpGet("vcard/{id:int}")]
    public async Task<IActionResult> ExportVCard(int id)
    {
        var emp = await _repo.GetAsync(id);
        if (emp == null) return NotFound();
        var sb = new StringBuilder();
        sb.AppendLine("BEGIN:VCARD");
        sb.AppendLine("VERSION:3.0");
        sb.AppendLine($"FN:{emp.RazonSocial}");
        sb.AppendLine($"ORG:{emp.RazonSocial}");
        // Optional fields are written only when non-empty; X-RFC and X-SECTOR use the vCard
        // extension prefix for non-standard properties.
        if (!string.IsNullOrEmpty(emp.RFC))    sb.AppendLine($"X-RFC:{emp.RFC}");
        if (!string.IsNullOrEmpty(emp.Email))  sb.AppendLine($"EMAIL:{emp.Email}");
        if (!string.IsNullOrEmpty(emp.Telefono)) sb.AppendLine($"TEL;TYPE=WORK,VOICE:{emp.Telefono}");
        if (!string.IsNullOrEmpty(emp.SitioWeb)) sb.AppendLine($"URL:{emp.SitioWeb}");
        if (!string.IsNullOrEmpty(emp.Direccion))
        {
            // ADR order is post-office box, extended address, street, city, region, postal code,
            // country; the first two stay empty and missing parts become empty fields, e.g.
            // Direccion "Av 1", Ciudad "Monterrey", rest null gives ";;Av 1;Monterrey;;;México".
            var adr = $";;{emp.Direccion};{emp.Ciudad ?? ""};{emp.Estado ?? ""};{emp.CodigoPostal ?? ""};México";
            sb.AppendLine($"ADR;TYPE=WORK:{adr}");
        }
        if (!string.IsNullOrEmpty(emp.Sector)) sb.AppendLine($"X-SECTOR:{emp.Sector}");
        sb.AppendLine("NOTE:Exportado desde Enlace Comercial Pro CRM");
        sb.AppendLine("END:VCARD");

        // The text is encoded as UTF-8 and sent as a text/vcard download.
        var bytes = Encoding.UTF8.GetBytes(sb.ToString());
        // Spaces in RazonSocial become underscores, e.g. "Grupo Norte SA" downloads as
        // "Grupo_Norte_SA.vcf".
        var fileName = emp.RazonSocial.Replace(" ", "_") + ".vcf";
        return File(bytes, "text/vcard", fileName);
    }
}
