/*
 * Serves the contract screen and its JSON API under Crm/Contratos. Every action that touches one
 * contract first passes PuedeVerAsync, which requires non-managers to own the contract and
 * requires everyone to pass the client-access check on HttpContext. Editing, cancelling and
 * downloading consult the signing service first: signatures lock a contract against edits,
 * signatures from two parties keep non-managers from cancelling it, and the frozen signed copy is
 * served instead of a regenerated one. Contract types, templates and the company picker are shared
 * lookups, and only managers (EsGestor) may write to them.
 */
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

/// <summary>
/// These policy, module and permission attributes apply to every action; actions that change
/// catalogs add their own EsGestor check on top.
/// </summary>
[Authorize(Policy = "Crm.Read")]
[Route("Crm/Contratos")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CRM.Contratos", "CRM.Empresas")]
public class ContratosController : Controller
{
    private readonly IContratosService _svc;
    private readonly IEmpresasRepository _empresas;
    private readonly IContratoPdfService _pdf;
    /// <summary>
    /// Besides signing, this service decides whether a contract is locked for editing, which
    /// document copy is served and how a signature is verified.
    /// </summary>
    private readonly IContratoFirmaService _firma;

    public ContratosController(
        IContratosService svc,
        IEmpresasRepository empresas,
        IContratoPdfService pdf,
        IContratoFirmaService firma)
    {
        _svc = svc;
        _empresas = empresas;
        _pdf = pdf;
        _firma = firma;
    }

    /// <summary>
    /// Falls back to "?" when the identity has no name, so owner comparisons and service calls
    /// still receive a non-null string.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "?";

    /// <summary>¿El usuario autenticado puede tocar este contrato? No-gestor → sólo el suyo; además se exige acceso al cliente.</summary>
    private async Task<bool> PuedeVerAsync(int id)
    {
        // Managers skip the owner match but still go through the client-access check below; anyone
        // else must match the stored owner, ignoring case.
        if (!User.EsGestor())
        {
            var dueno = await _svc.DuenoDeAsync(id);
            if (!string.Equals(dueno, Usuario(), StringComparison.OrdinalIgnoreCase)) return false;
        }
        return await Servicios.Auth.CrmTenantScope.ContratoEnEmpresaActivaAsync(HttpContext, id);
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Titulo"] = "Contratos";
        ViewBag.Seccion = "contratos";
        ViewBag.EsGestor = User.EsGestor();
        return View("~/Modulos/Crm/Vistas/Contratos/Index.cshtml");
    }

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] string? estatus, [FromQuery] string? texto)
    {
        // Listing is scoped by the caller's name and the active company, so the service decides
        // which rows each caller sees; estatus and texto may be null.
        var list = await _svc.ListarAsync(estatus, texto, Usuario(), HttpContext.EmpresaActivaProducto());
        return Json(new { ok = true, rows = list });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        // Access is checked before loading, so a caller without rights gets 403 even for an id
        // that does not exist.
        if (!await PuedeVerAsync(id)) return Forbid();
        var det = await _svc.GetDetalleAsync(id);
        if (det == null) return NotFound();
        det.Contrato.RutaDocumento = null;  // no expone la ruta interna
        return Json(new { ok = true, contrato = det.Contrato, clausulas = det.Clausulas });
    }

    [HttpPost("api/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] ContratoReq? req)
    {
        // A body that fails to bind arrives as null and is rejected together with a blank client
        // name.
        if (req == null || string.IsNullOrWhiteSpace(req.ClienteRazonSocial))
            return BadRequest(new { ok = false, error = "Faltan datos del contrato." });
        // Only ids above zero count as edits; null or 0 means a new contract, and the pattern
        // binds the id for the checks below.
        if (req.IdContrato is > 0 and var idExist)
        {
            if (!await PuedeVerAsync(idExist)) return Forbid();
            // Firmado/Terminado son inmutables: corregirlos sólo por Addendum.
            if (await _firma.TieneFirmasAsync(idExist))
                return BadRequest(new { ok = false, error = "El contrato está firmado y no se puede editar; registra un Addendum." });
        }
        // A linked company must pass per-user company access (waived for managers) and the
        // client-access check.
        if (req.IdEmpresa is > 0 and var idEmp)
        {
            if (!User.EsGestor() && !await _empresas.TieneAccesoAsync(idEmp, Usuario())) return Forbid();
            if (!await HttpContext.PuedeAccederClienteAsync(idEmp)) return Forbid();
        }

        // Sin responsable indicado, un contrato nuevo queda a nombre de quien lo registra.
        if ((req.IdContrato is null or 0) && string.IsNullOrWhiteSpace(req.AsignadoA))
            req.AsignadoA = Usuario();

        // Non-managers cannot choose the assignee. For example, a non-manager editing contract 7
        // with AsignadoA "ana" gets the assignee already stored on 7, or their own name if none is
        // stored; a new contract always becomes theirs.
        if (!User.EsGestor())
        {
            if (req.IdContrato is null or 0)
                req.AsignadoA = Usuario();
            else
            {
                var det0 = await _svc.GetDetalleAsync(req.IdContrato.Value);
                req.AsignadoA = det0?.Contrato?.AsignadoA ?? Usuario();
            }
        }
        else if (string.IsNullOrWhiteSpace(req.AsignadoA) && req.IdContrato is > 0)
        {
            // A manager who leaves the assignee blank on an edit keeps the stored one; blank new
            // contracts were already given the caller's name above.
            var det0 = await _svc.GetDetalleAsync(req.IdContrato.Value);
            req.AsignadoA = det0?.Contrato?.AsignadoA;
        }
        else if (!string.IsNullOrWhiteSpace(req.AsignadoA)
                 && !string.Equals(req.AsignadoA.Trim(), Usuario(), StringComparison.OrdinalIgnoreCase))
        {
            // The routing service is optional. Without it, the trimmed name is accepted as it
            // stands; with it, AgenteValidoAsync returns the name to store, or null to reject it.
            // Managers who name themselves never reach this branch.
            var routing = HttpContext.RequestServices.GetService(typeof(ILeadRoutingService)) as ILeadRoutingService;
            var val = routing == null
                ? req.AsignadoA.Trim()
                : await routing.AgenteValidoAsync(req.AsignadoA!);
            if (val == null)
                return BadRequest(new { ok = false, error = "El responsable '" + req.AsignadoA!.Trim() + "' no es un agente válido." });
            req.AsignadoA = val;
        }
        // Rule violations from the service arrive as InvalidOperationException and become a 400
        // with the service's message.
        try
        {
            var id = await _svc.GuardarAsync(req, Usuario());
            return Json(new { ok = true, idContrato = id });
        }
        catch (InvalidOperationException ex)
        {
            return BadRequest(new { ok = false, error = ex.Message });
        }
    }

    /// <summary>Petición para cambiar el estatus del contrato.</summary>
    public class CancelarContratoReq { public string? Estatus { get; set; } public string? Motivo { get; set; } }

    [HttpPost("api/{id:int}/cancelar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Cancelar(int id, [FromBody] CancelarContratoReq? req)
    {
        // After the access check, signatures are grouped by upper-cased Parte. Signatures from
        // "cliente", "CLIENTE" and "emisor" make two parties and block a non-manager with 409; a
        // null Parte counts as an empty-named party.
        if (!await PuedeVerAsync(id)) return Forbid();
        // Con firmas de ambas partes, sólo un gestor puede cancelarlo.
        if (!User.EsGestor() && (await _firma.ListarFirmasAsync(id)).Select(f => (f.Parte ?? "").ToUpperInvariant()).Distinct().Count() >= 2)
            return StatusCode(StatusCodes.Status409Conflict, new { ok = false, error = "Contrato firmado rebotado: se requieren las firmas de ambas partes para terminarlo." });
        try
        {
            // Without a body or a status, the target status defaults to "Cancelado". A false
            // result gives 400, and so does an ArgumentException, with its message.
            var ok = await _svc.CancelarAsync(id, req?.Estatus ?? "Cancelado", req?.Motivo, Usuario());
            return ok ? Json(new { ok = true }) : BadRequest(new { ok = false, error = "No fue posible actualizar el estatus." });
        }
        catch (ArgumentException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
    }

    /// <summary>Elimina el contrato.</summary>
    [HttpPost("api/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        // The service refuses deletions it will not perform by throwing InvalidOperationException,
        // which is returned as 400.
        if (!await PuedeVerAsync(id)) return Forbid();
        try
        {
            await _svc.EliminarAsync(id, Usuario());
            return Json(new { ok = true });
        }
        catch (InvalidOperationException ex)
        {
            return BadRequest(new { ok = false, error = ex.Message });
        }
    }

    /// <summary>Documento del contrato. Si tiene firmas, sirve el congelado con la constancia anexa; si no, el PDF generado o, en su defecto, el HTML imprimible.</summary>
    [HttpGet("api/{id:int}/pdf")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Pdf(int id)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        var det = await _svc.GetDetalleAsync(id);
        if (det == null) return NotFound(new { ok = false, error = "Contrato no encontrado." });
        // The download name is the contract number, or the id padded to six digits when there is
        // none: id 42 gives "Contrato-000042".
        var nombreBase = string.IsNullOrWhiteSpace(det.Contrato.NumeroContrato) ? $"Contrato-{id:D6}" : det.Contrato.NumeroContrato!;

        // Con firmas: documento congelado + constancia de firmantes.
        var doc = await _firma.ObtenerDocumentoCongeladoAsync(id);
        // Once the contract has signatures, only the frozen copy is served, so the output matches
        // what was signed.
        if (doc.TieneFirmas)
        {
            // Signatures exist but the stored bytes are missing; this is reported as 502, with the
            // service's error when one is present.
            if (doc.Bytes == null)
                return StatusCode(StatusCodes.Status502BadGateway, new { ok = false, error = doc.Error ?? "No se pudo obtener el contrato congelado." });
            // The frozen bytes are read as UTF-8 HTML, and the signer record is appended before
            // the result is returned as HTML rather than as a PDF file.
            var anexado = _pdf.AnexarConstancia(System.Text.Encoding.UTF8.GetString(doc.Bytes), doc.Firmas);
            return Content(anexado, "text/html; charset=utf-8");
        }

        // 1) Si el servidor genera el PDF, se entrega como archivo.
        var congelado = await _pdf.TryGenerarPdfAsync(id);
        // A null result means the server produced no PDF, so the code falls through to printable
        // HTML.
        if (congelado != null)
            return File(congelado, "application/pdf", $"{nombreBase}.pdf");

        // 2) Si no, la vista HTML imprimible.
        var html = await _pdf.RenderHtmlAsync(id, interactivo: false);
        // An empty render is treated as the contract not being found.
        return string.IsNullOrWhiteSpace(html)
            ? NotFound(new { ok = false, error = "Contrato no encontrado." })
            : Content(html, "text/html; charset=utf-8");
    }

    /// <summary>Indica si este despliegue puede generar el PDF en el servidor.</summary>
    [HttpGet("api/pdf-estado")]
    public IActionResult PdfEstado()
        => Json(new { ok = true, servidor = _pdf.PdfServidorDisponible });

    /// <summary>Traza de firmantes (constancia legible + historial) — sólo si se tiene acceso al contrato.</summary>
    [HttpGet("api/{id:int}/firmas")]
    public async Task<IActionResult> Firmas(int id)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        var hist = await _firma.ListarFirmasAsync(id);
        return Json(new { ok = true, rows = hist });
    }

    /// <summary>
    /// Firma el contrato con el certificado (.cer), la llave privada (.key) y su contraseña.
    /// </summary>
    [HttpPost("api/{id:int}/firmar")]
    [ValidateAntiForgeryToken]
    [RequestSizeLimit(256_000)]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Firmar(int id, [FromForm] string? parte, IFormFile? cer, IFormFile? key, [FromForm] string? password)
    {
        if (!await PuedeVerAsync(id)) return Forbid();
        // All three inputs are required here, but the password is only checked for being blank;
        // whether it opens the key is left to FirmarAsync.
        if (cer == null || key == null || string.IsNullOrWhiteSpace(password))
            return BadRequest(new { ok = false, error = "Faltan los archivos del certificado y su contraseña." });
        // Only the file-name extensions are checked, ignoring case; the file contents go to the
        // signing service as they are.
        if (!Path.GetExtension(cer.FileName ?? "").Equals(".cer", StringComparison.OrdinalIgnoreCase)
            || !Path.GetExtension(key.FileName ?? "").Equals(".key", StringComparison.OrdinalIgnoreCase))
            return BadRequest(new { ok = false, error = "Se requieren los archivos .cer y .key del SAT." });
        // Tamaño: ni vacío ni desmedido.
        if (cer.Length <= 0 || key.Length <= 0 || cer.Length > 5 * 1024 * 1024 || key.Length > 5 * 1024 * 1024)
            return BadRequest(new { ok = false, error = "El .cer/.key parece inválido (vacío o mayor de 5 MB)." });
        // Both uploads are buffered fully in memory, and RequestSizeLimit caps the whole request
        // body at 256,000 bytes.
        byte[] cerBytes, keyBytes;
        using (var ms = new MemoryStream()) { await cer.CopyToAsync(ms); cerBytes = ms.ToArray(); }
        using (var ms = new MemoryStream()) { await key.CopyToAsync(ms); keyBytes = ms.ToArray(); }
        // The party, both files, the password and the caller's name go to the service together; a
        // failed result returns its error as 400.
        var r = await _firma.FirmarAsync(id, parte, cerBytes, keyBytes, password, Usuario());
        if (!r.Ok) return BadRequest(new { ok = false, error = r.Error });
        return Json(new { ok = true, firma = r.Firma });
    }

    /// <summary>Verifica una firma. Requiere acceso al contrato (evita inventariar firmas de otros).</summary>
    [HttpGet("api/firma/{idFirma:int}/verificar")]
    public async Task<IActionResult> VerificarFirma(int idFirma)
    {
        // The signature is first resolved to its contract so that the normal contract access rule
        // applies; an unknown signature id gives 404 before any access check.
        var idContrato = await _firma.ContratoDeFirmaAsync(idFirma);
        if (idContrato == null) return NotFound(new { ok = false, error = "Firma no encontrada." });
        if (!await PuedeVerAsync(idContrato.Value)) return Forbid();
        var v = await _firma.VerificarAsync(idFirma);
        // Each verification flag is returned separately next to ok, so the caller can tell which
        // check failed.
        return Json(new { ok = v.Ok, integridad = v.IntegridadValida, firmaValida = v.FirmaValida, certVigente = v.CertificadoVigente, cadenaValida = v.CadenaValida, mensaje = v.Mensaje, firma = v.Firma });
    }

    // ─── Tipos de contrato (catálogo administrable) ────

    [HttpGet("api/tipos")]
    public async Task<IActionResult> Tipos() => Json(new { ok = true, rows = await _svc.ListarTiposAsync() });

    /// <summary>
    /// Both type listings are open to any user who passes the class-level checks; soloActivos
    /// defaults to false, so inactive types are included.
    /// </summary>
    [HttpGet("api/tipos-admin")]
    public async Task<IActionResult> TiposAdmin([FromQuery] bool soloActivos = false)
        => Json(new { ok = true, rows = await _svc.ListarTiposAdminAsync(soloActivos) });

    [HttpPost("api/tipos/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarTipo([FromBody] ContratoTipoDto? t)
    {
        if (!User.EsGestor()) return Forbid();
        if (t == null || string.IsNullOrWhiteSpace(t.Nombre))
            return BadRequest(new { ok = false, error = "Indica el nombre del tipo." });
        // The name is stored trimmed.
        t.Nombre = t.Nombre.Trim();
        var id = await _svc.GuardarTipoAsync(t);
        return Json(new { ok = true, idTipo = id });
    }

    [HttpPost("api/tipos/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarTipo(int id)
    {
        // Only managers may delete a type; the id is passed straight to the service.
        if (!User.EsGestor()) return Forbid();
        await _svc.EliminarTipoAsync(id);
        return Json(new { ok = true });
    }

    [HttpGet("api/autollenar-cliente/{idEmpresa:int}")]
    public async Task<IActionResult> AutollenarCliente(int idEmpresa)
    {
        // Uses the same two checks as linking a company in Guardar. Returns the company's data as
        // the client party, or 404 when the service returns null.
        if (!User.EsGestor() && !await _empresas.TieneAccesoAsync(idEmpresa, Usuario())) return Forbid();
        if (!await HttpContext.PuedeAccederClienteAsync(idEmpresa)) return Forbid();
        var datos = await _svc.AutollenarClienteAsync(idEmpresa);
        return datos == null ? NotFound(new { ok = false }) : Json(new { ok = true, parte = datos });
    }

    /// <summary>
    /// Issuer data comes synchronously from the service and takes no id, so it needs no
    /// per-contract check.
    /// </summary>
    [HttpGet("api/datos-emisor")]
    public IActionResult DatosEmisor() => Json(new { ok = true, parte = _svc.DatosEmisor() });

    // ─── Buscador de empresas (dropdown de clientes) ──────

    [HttpGet("api/empresas")]
    public async Task<IActionResult> Empresas([FromQuery] string? q)
    {
        // Managers list without a user filter (null), while everyone else passes their own name to
        // the repository.
        var usr = User.EsGestor() ? null : Usuario();
        var list = await _empresas.ListarAsync(q, null, EmpresaTipos.Cliente, usr, null, null);
        var emp = HttpContext.EmpresaActivaProducto();
        // Results are narrowed in memory to companies whose EmpresaOrigen matches the active
        // company, ignoring case, and reduced to id, name and RFC.
        return Json(new { ok = true, rows = list.Where(e => string.Equals(e.EmpresaOrigen, emp, StringComparison.OrdinalIgnoreCase)).Select(e => new { idEmpresa = e.IdEmpresa, razonSocial = e.RazonSocial, rfc = e.RFC }) });
    }

    // ─── Catálogo de plantillas (clausulado reutilizable) ─────────────────────

    [HttpGet("api/plantillas")]
    public async Task<IActionResult> ListarPlantillas()
        => Json(new { ok = true, rows = await _svc.ListarPlantillasAsync() });

    [HttpGet("api/plantillas/{id:int}")]
    public async Task<IActionResult> GetPlantilla(int id)
    {
        // Any user who passes the class checks can read a template; an unknown id gives 404.
        var det = await _svc.GetPlantillaAsync(id);
        return det == null ? NotFound() : Json(new { ok = true, plantilla = det.Plantilla, clausulas = det.Clausulas });
    }

    [HttpPost("api/plantillas/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarPlantilla([FromBody] ContratoPlantillaReq? req)
    {
        // Only managers save templates; a blank name is rejected before the service is called, and
        // the saved id is returned.
        if (!User.EsGestor()) return Forbid();
        if (req == null || string.IsNullOrWhiteSpace(req.Nombre))
            return BadRequest(new { ok = false, error = "Indica el nombre de la plantilla." });
        var id = await _svc.GuardarPlantillaAsync(req, Usuario());
        return Json(new { ok = true, idPlantilla = id });
    }

    [HttpPost("api/plantillas/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarPlantilla(int id)
    {
        // Only managers delete templates; the id is passed straight to the service.
        if (!User.EsGestor()) return Forbid();
        await _svc.EliminarPlantillaAsync(id);
        return Json(new { ok = true });
    }
}
