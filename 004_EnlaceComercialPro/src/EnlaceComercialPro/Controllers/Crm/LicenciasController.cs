/*
 * Exposes software licences through an authenticated page plus JSON endpoints under Crm/Licencias.
 * Listing, lookup, saving and deletion go to ILicenciasRepository. Movements, renewals, catalogue,
 * transfers, status changes, projected income and certificate uploads go to
 * ILicenciasAvanzadoService, while IEmpresasRepository only feeds the company search. Write
 * endpoints require an antiforgery token, and all but deletion pass the current user's name along
 * with the request.
 */
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Empresas;
using EnlaceComercialPro.Services.Crm.Licencias;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Licencias")]
public class LicenciasController : Controller
{
    private readonly ILicenciasRepository _repo;
    private readonly ILicenciasAvanzadoService _avanzado;
    private readonly IEmpresasRepository _empresas;

    public LicenciasController(ILicenciasRepository repo, ILicenciasAvanzadoService avanzado, IEmpresasRepository empresas)
    { _repo = repo; _avanzado = avanzado; _empresas = empresas; }

    /// <summary>
    /// Identities without a name are reported as "Sistema".
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "Sistema";

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Licencias de Software";
        ViewBag.SubMenu = "CrmLicencias";
        return View();
    }

    [HttpGet("detalle/{id:int}")]
    public async Task<IActionResult> Detalle(int id)
    {
        var item = await _repo.GetAsync(id);
        // An unknown id returns 404 before any view data is set.
        if (item == null) return NotFound();
        ViewData["Title"] = $"Licencia {item.Producto}";
        return View(item);
    }

    // ---- API ----

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] string? estatus, [FromQuery] int? idEmpresa, [FromQuery] string? texto)
    {
        var data = await _repo.ListarAsync(estatus, idEmpresa, texto);
        return Json(new { ok = true, data });
    }

    [HttpGet("api/proximas-vencer")]
    public async Task<IActionResult> ProximasAVencer([FromQuery] int dias = 30)
    {
        // dias defaults to 30 when the query omits it and is passed on without range checks.
        var data = await _repo.ProximasAVencerAsync(dias);
        return Json(new { ok = true, data });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        var lx = await _repo.GetAsync(id);
        if (lx == null) return NotFound();
        return Json(new { ok = true, item = lx });
    }

    [HttpPost("api/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] LicenciaReq req)
    {
        // Only Producto is checked here; a blank value returns 400 and nothing is saved.
        if (string.IsNullOrWhiteSpace(req.Producto))
            return BadRequest(new { ok = false, error = "Producto requerido." });
        var id = await _repo.GuardarAsync(req, Usuario());
        return Json(new { ok = true, id });
    }

    [HttpPost("api/{id:int}/eliminar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        await _repo.EliminarAsync(id);
        return Json(new { ok = true });
    }

    // ---- API avanzada ----

    [HttpGet("api/{id:int}/movimientos")]
    public async Task<IActionResult> Movimientos(int id)
    {
        var data = await _avanzado.ListarMovimientosAsync(id);
        return Json(new { ok = true, data });
    }

    [HttpPost("api/{id:int}/renovar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Renovar(int id, [FromBody] RenovarLicenciaReq req)
    {
        // There is no validation or exception mapping here, so any exception thrown by the service
        // propagates to the framework's error handling.
        var idMov = await _avanzado.RenovarAsync(id, req, Usuario());
        return Json(new { ok = true, idMovimiento = idMov });
    }

    [HttpGet("api/catalogo")]
    public async Task<IActionResult> Catalogo([FromQuery] bool soloActivos = true)
    {
        var data = await _avanzado.ListarCatalogoAsync(soloActivos);
        return Json(new { ok = true, data });
    }

    // ---- Transferencia y estatus ----

    [HttpPost("api/{id:int}/transferir"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Transferir(int id, [FromBody] TransferirLicenciaReq req)
    {
        // A missing body or a non-positive destination company id is rejected before the service
        // is called.
        if (req == null || req.IdEmpresaDestino <= 0)
            return BadRequest(new { ok = false, error = "Empresa destino requerida." });
        // Service ArgumentExceptions map to 400 and InvalidOperationExceptions to 409 Conflict,
        // each with the exception message as error; other exceptions propagate.
        try
        {
            var idMov = await _avanzado.TransferirClienteAsync(id, req, Usuario());
            return Json(new { ok = true, idMovimiento = idMov });
        }
        catch (ArgumentException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
        catch (InvalidOperationException ex) { return Conflict(new { ok = false, error = ex.Message }); }
    }

    [HttpPost("api/{id:int}/estatus"), ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarEstatus(int id, [FromBody] CambiarEstatusLicenciaReq req)
    {
        if (req == null || string.IsNullOrWhiteSpace(req.NuevoEstatus))
            return BadRequest(new { ok = false, error = "Estatus requerido." });
        // Only ArgumentException is translated to 400 here; an InvalidOperationException from the
        // service is not caught, unlike in Transferir.
        try
        {
            await _avanzado.CambiarEstatusAsync(id, req.NuevoEstatus, req.Motivo, Usuario());
            return Json(new { ok = true });
        }
        catch (ArgumentException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
    }

    // ---- Reportes / Dashboard ----

    [HttpGet("api/ingresos-proyectados")]
    public async Task<IActionResult> Ingresos()
    {
        var d = await _avanzado.IngresosProyectadosAsync();
        return Json(new { ok = true, data = d });
    }

    [HttpGet("api/empresas")]
    public async Task<IActionResult> Empresas([FromQuery] string? q)
    {
        // Searches only companies with status "ACTIVA" and projects each to id, legal name, trade
        // name and RFC, so the rest of the company record is not sent.
        var data = (await _empresas.ListarAsync(q, null, "ACTIVA"))
            .Select(e => new { e.IdEmpresa, e.RazonSocial, e.NombreComercial, e.RFC });
        return Json(new { ok = true, data });
    }

    // ---- Certificado ----

    [HttpPost("api/{id:int}/subir-certificado"), ValidateAntiForgeryToken]
    [RequestSizeLimit(15_000_000)]
    public async Task<IActionResult> SubirCertificado(int id, IFormFile archivo)
    {
        // The request is capped at 15,000,000 bytes by the attribute above; a missing or empty
        // file returns 400.
        if (archivo == null || archivo.Length == 0) return BadRequest(new { ok = false, error = "Archivo requerido." });
        // The stream is disposed when the action returns, so the service must finish reading it
        // within the awaited call.
        using var stream = archivo.OpenReadStream();
        var ruta = await _avanzado.SubirCertificadoAsync(id, stream, archivo.FileName, Usuario());
        return Json(new { ok = true, ruta });
    }
}
