/*
 * Serves the authenticated quotes pages and a JSON API for quotes. The API covers CRUD, status
 * changes, versions, approval rules and decisions, public links, PDF and HTML output, and merging
 * quotes. Basic storage goes through the repository, the extended workflow through the advanced
 * service, and rendering through the PDF service. Write actions pass the current user name from
 * Usuario to the repository or service. Approvals and rejections also start automation triggers
 * when an automation engine is supplied.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services.Crm.Cotizaciones;
using EnlaceComercialPro.Services.Crm.Automatizacion;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Cotizaciones")]
public class CotizacionesController : Controller
{
    private readonly ICotizacionesRepository _repo;
    private readonly ICotizacionesAvanzadoService _avanzado;
    private readonly ICotizacionPdfService _pdf;

    public CotizacionesController(
        ICotizacionesRepository repo,
        ICotizacionesAvanzadoService avanzado,
        ICotizacionPdfService pdf)
    {
        _repo = repo;
        _avanzado = avanzado;
        _pdf = pdf;
    }

    /// <summary>
    /// Falls back to "Sistema" when the identity has no name, so writes never receive a null user.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "Sistema";

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Cotizaciones";
        ViewBag.SubMenu = "CrmCotizaciones";
        return View();
    }

    [HttpGet("detalle/{id:int}")]
    public async Task<IActionResult> Detalle(int id)
    {
        var cot = await _repo.GetDetalleAsync(id);
        if (cot == null) return NotFound();
        // Without a web folio the title falls back to the id, e.g. "Cotización 42" for id 42.
        ViewData["Title"] = "Cotización " + (cot.Cabecera.FolioWeb ?? id.ToString());
        return View(cot);
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] string? estatus, [FromQuery] string? texto)
    {
        var data = await _repo.ListarAsync(estatus, texto);
        return Json(new { ok = true, data });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var d = await _repo.GetDetalleAsync(id);
        if (d == null) return NotFound();
        return Json(new { ok = true, data = d });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] CotizacionReq req)
    {
        // A prospect id of zero or less counts as missing, and a request whose partidas are null
        // or empty is also rejected before anything is stored.
        if (req.IdProspecto <= 0) return BadRequest(new { ok = false, message = "Prospecto requerido." });
        if (req.Partidas == null || req.Partidas.Count == 0)
            return BadRequest(new { ok = false, message = "Al menos una partida." });

        var id = await _repo.GuardarAsync(req, Usuario());
        return Json(new { ok = true, id });
    }

    [HttpPost("api/{id:int}/estatus")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarEstatus(int id, [FromBody] CambioEtapaReq req)
    {
        if (string.IsNullOrWhiteSpace(req.NuevoEstatus))
            return BadRequest(new { ok = false, message = "Estatus requerido." });
        // Only emptiness is checked here; which statuses are allowed is left to the repository.
        await _repo.CambiarEstatusAsync(id, req.NuevoEstatus);
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        await _repo.EliminarAsync(id);
        return Json(new { ok = true });
    }

    // ============ VERSIONES ============
    [HttpGet("api/{id:int}/versiones")]
    public async Task<IActionResult> ListarVersiones(int id)
    {
        var data = await _avanzado.ListarVersionesAsync(id);
        return Json(new { ok = true, data });
    }

    [HttpPost("api/{id:int}/nueva-version")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CrearNuevaVersion(int id, [FromBody] CrearVersionReq req)
    {
        // The reply's id is whatever the service returns for the new version; the route id only
        // names the source quote.
        var nuevaId = await _avanzado.CrearNuevaVersionAsync(id, req, Usuario());
        return Json(new { ok = true, id = nuevaId });
    }

    // ============ APROBACIÓN ============
    [HttpGet("api/reglas-aprobacion")]
    public async Task<IActionResult> ListarReglas()
    {
        var data = await _avanzado.ListarReglasAprobacionAsync();
        return Json(new { ok = true, data });
    }

    [HttpGet("api/{id:int}/evaluar-aprobacion")]
    public async Task<IActionResult> EvaluarAprobacion(int id)
    {
        // The service returns a three-part tuple: its first element is sent as requerida, while
        // tipo and detalle keep their own names.
        var (req, tipo, detalle) = await _avanzado.EvaluarAprobacionAsync(id);
        return Json(new { ok = true, requerida = req, tipo, detalle });
    }

    [HttpPost("api/{id:int}/aprobar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Aprobar(int id, [FromBody] AprobarCotizacionReq req, [FromServices] IAutomationEngineService? engine = null)
    {
        // The approval is stored first, so the trigger starts only after AprobarAsync completes
        // without throwing. A null body is allowed and gives a null comment.
        await _avanzado.AprobarAsync(id, Usuario(), req?.Comentario);
        if (engine != null)
        {
            // The trigger task is discarded rather than awaited, so the reply does not wait for
            // the automation rules and their outcome does not change it. The payload carries the
            // quote id twice, as idCotizacion and as entidadId.
            _ = engine.EvaluarTriggerAsync("COTIZACION_APROBADA", new Dictionary<string, object?>
            {
                ["idCotizacion"] = id,
                ["aprobador"] = Usuario(),
                ["comentario"] = req?.Comentario ?? "",
                ["entidadTipo"] = "Cotizacion",
                ["entidadId"] = id
            });
        }
        return Json(new { ok = true });
    }

    [HttpPost("api/{id:int}/rechazar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Rechazar(int id, [FromBody] AprobarCotizacionReq req, [FromServices] IAutomationEngineService? engine = null)
    {
        // This follows the same order as approval: the rejection is stored before the
        // COTIZACION_RECHAZADA trigger starts. Its payload names the user under rechazador instead
        // of aprobador.
        await _avanzado.RechazarAsync(id, Usuario(), req?.Comentario);
        if (engine != null)
        {
            _ = engine.EvaluarTriggerAsync("COTIZACION_RECHAZADA", new Dictionary<string, object?>
            {
                ["idCotizacion"] = id,
                ["rechazador"] = Usuario(),
                ["comentario"] = req?.Comentario ?? "",
                ["entidadTipo"] = "Cotizacion",
                ["entidadId"] = id
            });
        }
        return Json(new { ok = true });
    }

    // ============ LINKS PÚBLICOS ============
    [HttpPost("api/{id:int}/link-publico")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GenerarLinkPublico(int id)
    {
        // The service's link is returned as is, and the anonymous /cot/{hash} routes look quotes
        // up by hash through the same service.
        var link = await _avanzado.GenerarLinkPublicoAsync(id);
        return Json(new { ok = true, link });
    }

    // ============ PDF ============
    [HttpGet("api/{id:int}/pdf")]
    public async Task<IActionResult> Pdf(int id)
    {
        var bytes = await _pdf.GenerarPdfAsync(id);
        if (bytes == null) return NotFound();
        // Unlike the public download, this file name always uses the numeric id, e.g.
        // Cotizacion-42.pdf.
        return File(bytes, "application/pdf", $"Cotizacion-{id}.pdf");
    }

    [HttpGet("api/{id:int}/preview")]
    public async Task<IActionResult> Preview(int id)
    {
        var html = await _pdf.RenderHtmlAsync(id);
        if (html == null) return NotFound();
        return Content(html, "text/html");
    }

    // ============ UNIFICAR ============
    [HttpPost("api/unificar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Unificar([FromBody] UnificarCotizacionesReq req)
    {
        // A null body or a destination id of zero or less is rejected; the other fields of the
        // request are not checked here.
        if (req == null || req.IdCotizacionDestino <= 0)
            return BadRequest(new { ok = false, message = "Cotización destino requerida." });

        var total = await _avanzado.UnificarAsync(req, Usuario());
        return Json(new { ok = true, total });
    }
}
