/*
 * Serves a knowledge base through two controllers sharing one IKbService. The authenticated one
 * under Crm/Kb renders the admin page and offers JSON endpoints to list, save and delete
 * categories and articles. The anonymous one under kb renders the public help center from active
 * categories and published articles only. It looks articles up by slug instead of numeric id and
 * records a view with the caller's IP and user agent on each read.
 */
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Kb;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Kb")]
public class KbController : Controller
{
    private readonly IKbService _svc;
    public KbController(IKbService svc) => _svc = svc;
    /// <summary>
    /// Falls back to "Sistema" when the identity has no name; the result is passed as the author
    /// when an article is saved.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "Sistema";

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Knowledge Base";
        ViewBag.SubMenu = "CrmKb";
        return View("~/Views/Crm/Kb/Index.cshtml");
    }

    // ---- API categorías ----
    [HttpGet("api/categorias")]
    public async Task<IActionResult> ListarCategorias([FromQuery] bool soloActivas = false)
    {
        var data = await _svc.ListarCategoriasAsync(soloActivas);
        return Json(new { ok = true, data });
    }

    [HttpPost("api/categorias/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarCategoria([FromBody] KbCategoriaDto req)
    {
        // Only a blank name is rejected here with 400; other fields go to the service unchecked,
        // and the returned id is echoed back.
        if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, error = "Nombre requerido." });
        var id = await _svc.GuardarCategoriaAsync(req);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/categorias/{id:int}/eliminar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarCategoria(int id)
    {
        await _svc.EliminarCategoriaAsync(id);
        return Json(new { ok = true });
    }

    // ---- API artículos ----
    [HttpGet("api/articulos")]
    public async Task<IActionResult> ListarArticulos([FromQuery] int? idCategoria, [FromQuery] bool soloPublicados = false, [FromQuery] string? texto = null)
    {
        var data = await _svc.ListarArticulosAsync(idCategoria, soloPublicados, texto);
        return Json(new { ok = true, data });
    }

    [HttpGet("api/articulos/{id:int}")]
    public async Task<IActionResult> GetArticulo(int id)
    {
        var a = await _svc.GetArticuloAsync(id);
        // A missing article yields a bare 404 without the ok/error JSON body the other endpoints
        // use.
        if (a == null) return NotFound();
        return Json(new { ok = true, item = a });
    }

    [HttpPost("api/articulos/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarArticulo([FromBody] KbArticuloDto req)
    {
        if (string.IsNullOrWhiteSpace(req.Titulo)) return BadRequest(new { ok = false, error = "Título requerido." });
        var id = await _svc.GuardarArticuloAsync(req, Usuario());
        return Json(new { ok = true, id });
    }

    [HttpPost("api/articulos/{id:int}/eliminar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarArticulo(int id)
    {
        await _svc.EliminarArticuloAsync(id);
        return Json(new { ok = true });
    }
}

// ---- Controlador público (sin autenticación) ----
[AllowAnonymous]
[Route("kb")]
public class KbPublicoController : Controller
{
    private readonly IKbService _svc;
    public KbPublicoController(IKbService svc) => _svc = svc;

    [HttpGet("")]
    public async Task<IActionResult> Inicio([FromQuery] string? q)
    {
        ViewData["Title"] = "Centro de ayuda";
        ViewBag.Categorias = await _svc.ListarCategoriasAsync(true);
        // Passing null as category and true for published lists published articles of every
        // category, filtered by the query text q when present.
        ViewBag.Articulos = await _svc.ListarArticulosAsync(null, true, q);
        ViewBag.Query = q ?? "";
        return View("~/Views/Crm/Kb/Publico.cshtml");
    }

    [HttpGet("{slug}")]
    public async Task<IActionResult> Articulo(string slug)
    {
        var a = await _svc.GetArticuloPorSlugAsync(slug);
        if (a == null) return NotFound();
        // The IP falls back to an empty string when the connection has no remote address; the view
        // is recorded only after the slug resolved.
        var ip = HttpContext.Connection.RemoteIpAddress?.ToString() ?? "";
        var ua = HttpContext.Request.Headers.UserAgent.ToString();
        await _svc.RegistrarVistaAsync(a.IdArticulo, ip, ua);
        ViewData["Title"] = a.Titulo;
        return View("~/Views/Crm/Kb/Articulo.cshtml", a);
    }

    [HttpPost("{slug}/voto"), IgnoreAntiforgeryToken]
    public async Task<IActionResult> Votar(string slug, [FromQuery] bool positivo)
    {
        // Resolving the slug first gives an unknown slug a 404, and the vote is stored against the
        // numeric article id.
        var a = await _svc.GetArticuloPorSlugAsync(slug);
        if (a == null) return NotFound();
        await _svc.VotarAsync(a.IdArticulo, positivo);
        return Json(new { ok = true });
    }
}
