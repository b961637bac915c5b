/*
 * Serves the support-policy section of the CRM: HTML pages for the list, the template catalog, the
 * detail and public verification, plus JSON endpoints that those pages call. Each action forwards
 * to one of five injected services: the policy repository for basic CRUD, the advanced service for
 * hours movements, renewals, adjustments, status changes and projections, the company repository
 * for the company list, the catalog service for plan templates, and the PDF service for documents
 * and verification data. JSON replies use the shape { ok, data } or { ok, id }, and rejected input
 * returns 400 with { ok = false, mensaje }. Every route needs an authenticated user except
 * verification, and every POST route also needs an antiforgery token.
 */
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Empresas;
using EnlaceComercialPro.Services.Crm.Polizas;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Security.Cryptography;
using System.Text;

namespace EnlaceComercialPro.Controllers.Crm;

/// <summary>Pólizas de soporte.</summary>
[Authorize]
[Route("Crm/Polizas")]
public class PolizasController : Controller
{
    private readonly IPolizasRepository _repo;
    private readonly IPolizasAvanzadoService _avanzado;
    private readonly IEmpresasRepository _empresas;
    private readonly IPolizasCatalogoService _catalogo;
    private readonly IPolizaPdfService _pdf;

    public PolizasController(
        IPolizasRepository repo,
        IPolizasAvanzadoService avanzado,
        IEmpresasRepository empresas,
        IPolizasCatalogoService catalogo,
        IPolizaPdfService pdf)
    {
        _repo = repo;
        _avanzado = avanzado;
        _empresas = empresas;
        _catalogo = catalogo;
        _pdf = pdf;
    }

    /// <summary>
    /// Name of the signed-in user, passed as the author of hours consumption, renewals, adjustments
    /// and status changes; falls back to "Sistema" when the identity has no name.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "Sistema";

    /// <summary>
    /// Compares two codes without regard to letter case by upper-casing both and comparing their
    /// UTF-8 bytes with FixedTimeEquals, whose running time does not depend on where the bytes
    /// first differ. A null on either side gives false, and strings with different byte lengths
    /// never match. Example: "ab12" and "AB12" match; "ab12" and "ab1" do not.
    /// </summary>
    private static bool HmacCoincide(string? esperado, string? recibido)
    {
        if (esperado == null || recibido == null) return false;
        var a = Encoding.UTF8.GetBytes(esperado.ToUpperInvariant());
        var b = Encoding.UTF8.GetBytes(recibido.ToUpperInvariant());
        return CryptographicOperations.FixedTimeEquals(a, b);
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Pólizas de Soporte";
        ViewBag.SubMenu = "CrmPolizas";
        return View();
    }

    [HttpGet("catalogo")]
    public IActionResult Catalogo()
    {
        ViewData["Title"] = "Catálogo de plantillas";
        ViewBag.SubMenu = "CrmPolizas";
        // The view is named by full path rather than found by action name.
        return View("~/Views/Crm/Polizas/Catalogo.cshtml");
    }

    [HttpGet("api/catalogo")]
    public async Task<IActionResult> ListarCatalogo([FromQuery] bool soloActivos = true)
    {
        var rows = await _catalogo.ListarAsync(soloActivos);
        return Json(new { ok = true, data = rows });
    }

    [HttpGet("api/catalogo/{id:int}")]
    public async Task<IActionResult> GetPlan(int id)
    {
        var dto = await _catalogo.GetAsync(id);
        if (dto == null) return NotFound();
        return Json(new { ok = true, data = dto });
    }

    [HttpPost("api/catalogo/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarPlan([FromBody] PolizaPlanDto req)
    {
        // Codigo, Nombre and TipoPoliza must each hold non-blank text; no other field of the
        // template is checked here.
        if (req == null || string.IsNullOrWhiteSpace(req.Codigo) || string.IsNullOrWhiteSpace(req.Nombre) || string.IsNullOrWhiteSpace(req.TipoPoliza))
            return BadRequest(new { ok = false, mensaje = "Código, nombre y tipo son requeridos." });
        var id = await _catalogo.GuardarAsync(req);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/catalogo/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarPlan(int id)
    {
        await _catalogo.EliminarAsync(id);
        return Json(new { ok = true });
    }

    [HttpGet("detalle/{id:int}")]
    public async Task<IActionResult> Detalle(int id)
    {
        var p = await _repo.GetAsync(id);
        if (p == null) return NotFound();
        // The title falls back to the policy type only when Nombre is null. Example: Nombre null
        // and TipoPoliza "Mensual" give "Póliza Mensual".
        ViewData["Title"] = "Póliza " + (p.Nombre ?? p.TipoPoliza);
        return View(p);
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] string? estatus, [FromQuery] int? idEmpresa)
    {
        var rows = await _repo.ListarAsync(estatus, idEmpresa);
        return Json(new { ok = true, data = rows });
    }

    [HttpGet("api/empresas")]
    public async Task<IActionResult> Empresas([FromQuery] string? q)
    {
        // Only companies with status "ACTIVA" are listed, q is passed as the search text and the
        // second filter is left null. Each row is then cut down to four camelCase fields.
        var rows = await _empresas.ListarAsync(q, null, "ACTIVA");
        var mapped = rows.Select(e => new { idEmpresa = e.IdEmpresa, razonSocial = e.RazonSocial, nombreComercial = e.NombreComercial, rfc = e.RFC });
        return Json(new { ok = true, data = mapped });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var p = await _repo.GetAsync(id);
        if (p == null) return NotFound();
        return Json(new { ok = true, data = p });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] PolizaReq req)
    {
        // A positive company id and a non-blank policy type are required; the remaining fields go
        // to the repository unchecked.
        if (req == null || req.IdEmpresa <= 0 || string.IsNullOrWhiteSpace(req.TipoPoliza))
            return BadRequest(new { ok = false, mensaje = "Empresa y tipo de póliza requeridos." });
        var id = await _repo.GuardarAsync(req);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        await _repo.EliminarAsync(id);
        return Json(new { ok = true });
    }

    [HttpGet("api/{id:int}/movimientos")]
    public async Task<IActionResult> Movimientos(int id)
    {
        var rows = await _avanzado.ListarMovimientosAsync(id);
        return Json(new { ok = true, data = rows });
    }

    [HttpPost("api/{id:int}/consumir")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Consumir(int id, [FromBody] ConsumirHorasReq req)
    {
        // The hours balances returned by the service are sent back as bolsas, with the operation
        // attributed to the current user.
        var bolsas = await _avanzado.ConsumirHorasAsync(id, req, Usuario());
        return Json(new { ok = true, bolsas });
    }

    [HttpPost("api/{id:int}/renovar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Renovar(int id, [FromBody] RenovarPolizaReq req)
    {
        var bolsas = await _avanzado.RenovarAsync(id, req, Usuario());
        return Json(new { ok = true, bolsas });
    }

    [HttpPost("api/{id:int}/ajustar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Ajustar(int id, [FromBody] AjustarHorasReq req)
    {
        var bolsas = await _avanzado.AjustarHorasAsync(id, req, Usuario());
        return Json(new { ok = true, bolsas });
    }

    [HttpPost("api/{id:int}/estatus")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarEstatus(int id, [FromBody] CambiarEstatusPolizaReq req)
    {
        if (req == null || string.IsNullOrWhiteSpace(req.NuevoEstatus))
            return BadRequest(new { ok = false, mensaje = "Estatus requerido." });
        // Only ArgumentException from the service becomes a 400 that carries its message; any
        // other exception propagates.
        try
        {
            await _avanzado.CambiarEstatusAsync(id, req.NuevoEstatus, req.Motivo, Usuario());
            return Json(new { ok = true });
        }
        catch (ArgumentException ex)
        {
            return BadRequest(new { ok = false, mensaje = ex.Message });
        }
    }

    [HttpGet("api/proximas-vencer")]
    public async Task<IActionResult> ProximasVencer([FromQuery] int dias = 30)
    {
        var rows = await _avanzado.ProximasAVencerAsync(dias);
        return Json(new { ok = true, data = rows });
    }

    [HttpGet("api/{id:int}/tickets-vinculados")]
    public async Task<IActionResult> TicketsVinculados(int id)
    {
        var rows = await _avanzado.TicketsVinculadosAsync(id);
        return Json(new { ok = true, data = rows });
    }

    [HttpGet("api/{id:int}/pdf")]
    public async Task<IActionResult> DescargarPdf(int id)
    {
        var bytes = await _pdf.GenerarPdfAsync(id);
        // A null document from the PDF service means no policy to render, so the reply is 404.
        if (bytes == null) return NotFound();
        // The download file name embeds the id, e.g. id 42 gives "Poliza-42.pdf".
        return File(bytes, "application/pdf", $"Poliza-{id}.pdf");
    }

    [HttpGet("api/{id:int}/preview")]
    public async Task<IActionResult> PreviewHtml(int id)
    {
        var html = await _pdf.RenderHtmlAsync(id);
        if (html == null) return NotFound();
        return Content(html, "text/html");
    }

    [AllowAnonymous]
    [HttpGet("verificar/{id:int}/{hmac}")]
    public async Task<IActionResult> Verificar(int id, string hmac)
    {
        // ObtenerResumenAsync returns whether the policy exists, the expected code and a summary
        // of its data, all read before any comparison.
        var (exists, expected, datos) = await _pdf.ObtenerResumenAsync(id);
        ViewBag.PolizaExiste = exists;
        ViewBag.IdPoliza = id;
        ViewBag.HmacRecibido = hmac;
        // The check passes only when the policy exists and the received code matches. The expected
        // code and the summary reach the view only when it passes, while the id and the received
        // code are always shown.
        var valido = exists && HmacCoincide(expected, hmac);
        ViewBag.HmacActual = valido ? expected : null;
        ViewBag.HmacValido = valido;
        ViewBag.Datos = null;
        if (valido) ViewBag.Datos = datos;
        return View("~/Views/Crm/Polizas/Verificar.cshtml");
    }

    [HttpGet("api/ingresos-proyectados")]
    public async Task<IActionResult> Ingresos()
    {
        // Takes no parameters and returns whatever projection the advanced service computes.
        var dto = await _avanzado.IngresosProyectadosAsync();
        return Json(new { ok = true, data = dto });
    }
}
