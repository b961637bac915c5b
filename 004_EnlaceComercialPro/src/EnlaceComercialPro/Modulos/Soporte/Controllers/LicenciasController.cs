/*
 * Exposes the licence directory as MVC pages and JSON endpoints under Crm/Licencias, with reads,
 * writes, renewals, transfers, status changes, certificates and a company picker. Nearly every
 * action that takes a licence id first calls PuedeVerAsync, which combines the request-company
 * check with the per-user owner scope. An out-of-scope id therefore answers 404 exactly like a
 * missing one. Write actions also check the destination company, then hand the work to the
 * repository or the advanced service. They translate ArgumentException and
 * InvalidOperationException into 400 or 409 JSON bodies shaped as { ok, error }. CrearClienteCrm
 * finds or creates the CRM company and sales lead for a customer so licences can be tied to them
 * without entering data twice.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Security;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

/// <summary>
/// Directorio de licencias: CRUD, renovación, transferencia y estatus.
/// Multi-tenant: el alcance (propias/todas) depende del usuario y de la empresa efectiva.
/// </summary>
[Authorize(Policy = "Crm.LicenciasRead")]
[Route("Crm/Licencias")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CrmLicencias")]
public class LicenciasController : Controller
{
    /// <summary>
    /// Holds licence data plus the per-licence company lookup used for scoping.
    /// </summary>
    private readonly ILicenciasRepository _repo;
    /// <summary>
    /// Holds renewals, movements, transfers, status changes, the catalogue, income and
    /// certificates; the controller only validates before calling it.
    /// </summary>
    private readonly ILicenciasAvanzadoService _avanzado;
    private readonly IEmpresasRepository _empresas;
    private readonly IPipelineRepository _pipeline;
    public LicenciasController(ILicenciasRepository repo, ILicenciasAvanzadoService avanzado, IEmpresasRepository empresas, IPipelineRepository pipeline)
    { _repo = repo; _avanzado = avanzado; _empresas = empresas; _pipeline = pipeline; }

    /// <summary>
    /// Falls back to "??" when the identity carries no name, so audit fields are never null.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "??";
    /// <summary>
    /// A null result means the user sees every licence of the effective company; any non-null value
    /// restricts them to companies they have access to.
    /// </summary>
    private string? Solo() => RequestTenant.UsuarioSoloMios(User);
    private string? Emp() => RequestTenant.EmpresaEfectiva(HttpContext);

    // Alcance por propietario:
    private async Task<bool> PuedeVerAsync(int id)
    {
        // El NUMERO de licencia es secuencial global y este repo no filtra por empresa,
        // asi que un id de OTRA empresa era legible/escribible cambiando el numero en la URL.
        if (!(await _repo.EmpresaDeAsync(id) is int idEmpLic && await RequestTenant.SolicitudTocaEmpresaAsync(HttpContext, idEmpLic)))
            return false;
        // Unrestricted users pass once the request-company check succeeds; restricted users also
        // need the licence's company to resolve to an int and be accessible to them, so a licence
        // with no company is hidden from them.
        return Solo() == null || (await _repo.EmpresaDeAsync(id) is int e && await _empresas.TieneAccesoAsync(e, RequestTenant.UsuarioActual(User)));
    }

    // ---------- Páginas ----------
    [HttpGet("")]
    public IActionResult Index()
    {
        // The index view loads its rows from the api/listar endpoint, so no model is passed.
        ViewData["HideHeader"] = "true";
        ViewBag.Seccion = "licencias";
        return View();
    }

    [HttpGet("detalle/{id:int}")]
    public async Task<IActionResult> Detalle(int id)
    {
        // The scope check runs before loading, so an id from outside the scope and a missing id
        // both give 404.
        if (!await PuedeVerAsync(id)) return NotFound();
        var lic = await _repo.GetAsync(id);
        if (lic == null) return NotFound();
        ViewData["HideHeader"] = "Licencia " + lic.Producto;
        return View(lic);
    }

    // ---------- API ----------
    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] string? estatus,
        [FromQuery] int? idEmpresa, [FromQuery] string? texto)
    {
        // Status, company and free-text filters are passed through together with the user scope
        // and the effective company, so the repository returns only rows the caller may see.
        var lista = await _repo.ListarAsync(estatus, idEmpresa, texto, Solo(), Emp());
        return Json(new { ok = true, rows = lista });
    }

    // Motor 360 / cero reingreso:
    // El módulo de Licencias crea o vincula la Empresa CRM para no duplicar.
    public class CrearClienteCrmReq
    {
        /// <summary>
        /// Legal name of the customer; required, trimmed, and reused as trade name and lead name.
        /// </summary>
        public string? Razon { get; set; }
        /// <summary>
        /// Optional tax id; blank becomes null and any other value is trimmed and upper-cased, so "
        /// abc123 " is looked up as "ABC123".
        /// </summary>
        public string? Rfc { get; set; }
    }

    [HttpPost("api/crear-cliente-crm")]
    [Authorize(Policy = "Crm.LicenciasWrite")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CrearClienteCrm([FromBody] CrearClienteCrmReq req)
    {
        // A missing body and a blank name are both rejected with the same 400.
        if (req == null || string.IsNullOrWhiteSpace(req.Razon))
            return BadRequest(new { ok = false, error = "La razón social es obligatoria." });

        var razon = req.Razon.Trim();
        var rfc = string.IsNullOrWhiteSpace(req.Rfc)
            ? null
            : req.Rfc.Trim().ToUpperInvariant();
        bool yaExistia = false;

        // An existing company with this RFC is reused instead of creating a duplicate.
        int? idExistente = await _empresas.BuscarIdPorRfcAsync(rfc);
        // Non-admins must already have access to the matching company; admins skip this check but
        // still face the request-company check below, so both give 409 rather than revealing the
        // company.
        if (idExistente.HasValue && !RequestTenant.EsAdmin(User) &&
            !await _empresas.TieneAccesoAsync(idExistente.Value, Usuario()))
            return Conflict(new { ok = false, error = "El RFC pertenece a una empresa fuera de tu alcance." });
        if (idExistente.HasValue &&
            !await RequestTenant.SolicitudTocaEmpresaAsync(HttpContext, idExistente.Value))
            return Conflict(new { ok = false, error = "El RFC pertenece a una empresa fuera de tu alcance." });

        int idEmpresa;

        // Reusing sets yaExistia, which tells the caller no new company was created.
        if (idExistente.HasValue)
        {
            idEmpresa = idExistente.Value;
            yaExistia = true;
        }
        else
        {
            // A new company is saved as ACTIVO and assigned to the current user.
            idEmpresa = await _empresas.GuardarAsync(new EnlaceComercialPro.Modulos.Crm.Modelos.EmpresaReq
            {
                RazonSocial = razon,
                NombreComercial = razon,
                RFC = rfc,
                Estatus = "ACTIVO",
                AsignadoA = Usuario()
            }, Usuario());

            // Sealing happens only for newly created companies; its failures are swallowed inside
            // the helper.
            await SellarEmpresaCrmAsync(idEmpresa);
        }

        // Stays 0 when no lead could be used, and the response reports that as idProspecto 0.
        int idLead = 0;
        try
        {
            var idLeadExistente = await _pipeline.BuscarIdPorRfcAsync(rfc);
            // An existing lead outside the request company, or owned by someone else when the
            // caller is not an admin (owner compared case-insensitively), is neither reused nor
            // replaced, so idLead stays 0 and no link is made.
            if (idLeadExistente.HasValue &&
                !await EnlaceComercialPro.Modulos.Crm.CrmPeticionExtensions.PerteneceAlContextoActualAsync(HttpContext, idLeadExistente.Value))
                idLead = 0;
            else if (idLeadExistente.HasValue && !RequestTenant.EsAdmin(User) &&
                !string.Equals(await _pipeline.DuenoDeAsync(idLeadExistente.Value), Usuario(), StringComparison.OrdinalIgnoreCase))
                idLead = 0;
            else if (idLeadExistente.HasValue)
            {
                idLead = idLeadExistente.Value;
                // yaExistia also becomes true when only the lead already existed.
                yaExistia = true;
            }
            else
            {
                // A new lead is tagged with origin LICENCIAS and status NUEVO.
                idLead = await _pipeline.GuardarAsync(new EnlaceComercialPro.Modulos.Crm.Modelos.ProspectoReq
                {
                    Nombre = razon,
                    Empresa = razon,
                    RFC = rfc,
                    Origen = "LICENCIAS",
                    Estatus = "NUEVO",
                    AsignadoA = Usuario()
                }, Usuario());
            }

            // Only leads created here get the origin company stamped; reused leads keep their
            // existing origin.
            if (idLead > 0 && !idLeadExistente.HasValue)
            {
                await _pipeline.SellarEmpresaOrigenAsync(idLead, RequestTenant.EmpresaEfectiva(HttpContext));
            }

            if (idLead > 0)
            {
                // Links the lead to the company, whether each was reused or newly created.
                await _pipeline.LigarEmpresaConvertidaAsync(idLead, idEmpresa);
            }
        }
        catch
        {
            // No bloquea la alta de licencia. La empresa es el dato maestro mínimo.
        }

        // Returns ok even when the lead block failed, because the company has already been saved;
        // idLead may still hold a value set before the failure.
        return Json(new
        {
            ok = true,
            idEmpresa,
            idProspecto = idLead,
            razon,
            yaExistia
        });
    }

    [HttpGet("api/proximas-vencer")]
    public async Task<IActionResult> ProximasAVencer([FromQuery] int dias = 30)
    {
        // Restricted users get 403 here because this list is not filtered per owner; dias defaults
        // to 30.
        if (Solo() != null) return Forbid();
        var lista = await _repo.ProximasAVencerAsync(dias, Emp());
        return Json(new { ok = true, rows = lista });
    }

    [HttpGet("api/{id:int}")]
    public async Task<IActionResult> Get(int id)
    {
        // Same scope-before-load order as Detalle, so out-of-scope and missing ids both give 404.
        if (!await PuedeVerAsync(id)) return NotFound();
        var l = await _repo.GetAsync(id);
        if (l == null) return NotFound();
        return Json(new { ok = true, licencia = l });
    }

    /// <summary>Crea o actualiza una licencia y responde con su id.</summary>
    [HttpPost("api/guardar")]
    [Authorize(Policy = "Crm.LicenciasWrite")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] LicenciaReq req,
        [FromServices] ILeadRoutingService routing)
    {
        // Asignamos el agente unicamente si la clave es valida.
        if (!string.IsNullOrWhiteSpace(req.AgenteAsignado))
        {
            // The validated value returned by the routing service replaces the raw input, so the
            // saved agent is its canonical form; a blank value is stored as null.
            var agente = await routing.AgenteValidoAsync(req.AgenteAsignado);
            if (agente == null)
                return BadRequest(new { ok = false, error = $"El agente '{req.AgenteAsignado.Trim()}' no existe o esta inactivo como usuario CRM." });
            req.AgenteAsignado = agente;
        }
        else req.AgenteAsignado = null;

        // Required-field checks run before any scope check, so malformed requests get 400 without
        // touching the database.
        if (string.IsNullOrWhiteSpace(req.Producto))
            return BadRequest(new { ok = false, error = "El producto es obligatorio." });

        // NumeroSerie es OBLIGATORIO: es la llave unica de la licencia.
        if (string.IsNullOrWhiteSpace(req.NumeroSerie))
            return BadRequest(new { ok = false, error = "El número de serie es obligatorio (clave única de la licencia)." });

        // The pattern also binds idEmpNueva, which every later access and duplicate check uses.
        if (req.IdEmpresa is not int idEmpNueva || idEmpNueva <= 0)
            return BadRequest(new { ok = false, error = "Vincula la licencia a una empresa del CRM." });

        // Restricted users: on edit both the existing licence and the destination company must be
        // in scope, which covers moving a licence between companies; on create only the
        // destination is checked.
        if (Solo() != null)
        {
            // Al editar: el destino debe ser propio y la licencia también. Al crear: la
            // empresa destino debe ser propia.
            if (req.IdLicencia is int idLic && idLic > 0)
            {
                // Returns 404 for a licence outside scope but 403 for a destination outside scope.
                if (!await PuedeVerAsync(idLic)) return NotFound();
                if (!await _empresas.TieneAccesoAsync(idEmpNueva, RequestTenant.UsuarioActual(User))) return Forbid();
            }
            else if (!await _empresas.TieneAccesoAsync(idEmpNueva, RequestTenant.UsuarioActual(User)))
                return Forbid();
        }
        // La licencia editada y la empresa destino deben pertenecer a la empresa de la solicitud.
        if (req.IdLicencia is int idGuard && idGuard > 0 &&
            !(await _repo.EmpresaDeAsync(idGuard) is int idEmpGuard && await RequestTenant.SolicitudTocaEmpresaAsync(HttpContext, idEmpGuard)))
            return NotFound();
        // Runs for create and edit alike, after the optional check on the edited licence.
        if (!await RequestTenant.SolicitudTocaEmpresaAsync(HttpContext, idEmpNueva))
            return Forbid();

        // A null status becomes an empty string, so the repository never receives null; "activa "
        // becomes "ACTIVA".
        req.Estatus = (req.Estatus ?? "").Trim().ToUpperInvariant();
        // Las fechas de una licencia deben ser coherentes.
        if (req.FechaAdquisicion.HasValue && req.FechaVencimiento.HasValue
            && req.FechaVencimiento.Value.Date < req.FechaAdquisicion.Value.Date)
            return BadRequest(new
            {
                ok = false,
                error = "La fecha de vencimiento no puede ser anterior a la fecha de adquisición."
            });

        // When editing, the licence's own id is excluded so it does not count as its own
        // duplicate; 0 or null means a new licence.
        int? idLicExcluir = req.IdLicencia is int idX && idX > 0 ? idX : null;
        // First rejects the same product and serial within the target company, then the same
        // serial anywhere; both give 409.
        if (await _repo.ExisteDuplicadoAsync(idEmpNueva, req.IdProductoCatalogo, req.Producto, req.NumeroSerie, idLicExcluir))
            return Conflict(new
            {
                ok = false,
                error = string.IsNullOrWhiteSpace(req.NumeroSerie)
                    ? "Ya existe una licencia de ese producto en esta empresa. Edita la existente en lugar de crear otra."
                    : "Ya existe una licencia de ese producto en esta empresa con el mismo número de serie. Edita la existente en lugar de crear otra."
            });
        if (await _repo.ExisteSerieGlobalAsync(req.NumeroSerie, idLicExcluir))
            return Conflict(new
            {
                ok = false,
                error = "El número de serie ya existe en otra licencia (es el identificador único global de la licencia). Edita la existente o usa otro número."
            });
        // Repository validation errors come back as 400 with their message, and any other
        // exception propagates.
        try
        {
            // Returns the id of the saved licence, new or existing.
            var id = await _repo.GuardarAsync(req, Usuario());
            return Json(new { ok = true, idLicencia = id });
        }
        catch (ArgumentException ex)
        { return BadRequest(new { ok = false, error = ex.Message }); }
        catch (InvalidOperationException ex)
        { return BadRequest(new { ok = false, error = ex.Message }); }
    }

    [HttpPost("api/{id:int}/eliminar")]
    [Authorize(Policy = "Crm.LicenciasWrite")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        // Deletion is allowed only for licences the caller can see; others get 404.
        if (!await PuedeVerAsync(id)) return NotFound();
        await _repo.EliminarAsync(id);
        return Json(new { ok = true });
    }

    // ---------- Motor 360: movimientos ----------
    [HttpGet("api/{id:int}/movimientos")]
    public async Task<IActionResult> Movimientos(int id)
    {
        // Movement history is scoped by the licence check only; the service receives just the id.
        if (!await PuedeVerAsync(id)) return NotFound();
        var lista = await _avanzado.ListarMovimientosAsync(id);
        return Json(new { ok = true, movimientos = lista });
    }

    [HttpGet("api/{id:int}/facturas")]
    public async Task<IActionResult> Facturas(int id)
    {
        // Invoices are read through the repository after the same scope check.
        if (!await PuedeVerAsync(id)) return NotFound();
        var lista = await _repo.FacturasDeAsync(id);
        return Json(new { ok = true, facturas = lista });
    }

    /// <summary>
    /// Renueva una licencia. La operación vive en ILicenciasAvanzadoService; el controlador
    /// solo valida, aplica multi-tenant y traduce errores de negocio a respuestas JSON.
    /// </summary>
    [HttpPost("api/{id:int}/renovar")]
    [Authorize(Policy = "Crm.LicenciasWrite")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Renovar(int id, [FromBody] RenovarLicenciaReq req)
    {
        // The scope check comes before the null-body check, so an out-of-scope id gets 404 even
        // without a body.
        if (!await PuedeVerAsync(id)) return NotFound();
        if (req == null) return BadRequest(new { ok = false, error = "Datos de renovación no recibidos." });

        try
        {
            // The service returns the id of the movement recording the renewal.
            var idMov = await _avanzado.RenovarAsync(id, req, Usuario());
            return Json(new { ok = true, idMovimiento = idMov });
        }
        catch (ArgumentException ex)
        { return BadRequest(new { ok = false, error = ex.Message }); }
        catch (InvalidOperationException ex)
        { return BadRequest(new { ok = false, error = ex.Message }); }
    }

    // ---------- Motor estratégico: catálogo de productos ----------
    [HttpGet("api/catalogo")]
    public async Task<IActionResult> Catalogo([FromQuery] bool soloActivos = true)
    {
        // Active products only by default; pass soloActivos=false to include inactive ones. The
        // list is not filtered by user or company.
        var lista = await _avanzado.ListarCatalogoAsync(soloActivos);
        return Json(new { ok = true, productos = lista });
    }

    // ---------- Transferencia de cliente ----------
    [HttpPost("api/{id:int}/transferir")]
    [Authorize(Policy = "Crm.LicenciasWrite")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Transferir(int id, [FromBody] TransferirLicenciaReq req)
    {
        // Input is validated before scope, so a missing destination gives 400 even for an unknown
        // licence.
        if (req == null || req.IdEmpresaDestino <= 0)
            return BadRequest(new { ok = false, error = "Indica el cliente (empresa CRM) destino." });
        if (!await PuedeVerAsync(id)) return NotFound();
        // La empresa destino debe ser tuya.
        if (Solo() != null)
        {
            // Restricted users may only move licences to companies they have access to.
            if (!await _empresas.TieneAccesoAsync(req.IdEmpresaDestino, RequestTenant.UsuarioActual(User))) return Forbid();
        }
        if (!await RequestTenant.SolicitudTocaEmpresaAsync(HttpContext, req.IdEmpresaDestino))
            return Forbid();
        try
        {
            // Unlike Renovar, an InvalidOperationException from the service is answered with 409
            // here.
            var nuevoId = await _avanzado.TransferirClienteAsync(id, req, Usuario());
            return Json(new { ok = true, idMovimiento = nuevoId });
        }
        catch (ArgumentException ex)
        { return BadRequest(new { ok = false, error = ex.Message }); }
        catch (InvalidOperationException ex)
        { return Conflict(new { ok = false, error = ex.Message }); }
    }

    // ---------- Estatus ----------
    [HttpPost("api/{id:int}/estatus")]
    [Authorize(Policy = "Crm.LicenciasWrite")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CambiarEstatus(int id, [FromBody] CambiarEstatusLicenciaReq req)
    {
        // A blank status is rejected before the licence is looked up.
        if (req == null || string.IsNullOrWhiteSpace(req.NuevoEstatus))
        {
            return BadRequest(new { ok = false, error = "Estatus no válido para cambio manual." });
        }
        if (!await PuedeVerAsync(id)) return NotFound();
        try
        {
            // Only ArgumentException is turned into 400; other errors propagate.
            await _avanzado.CambiarEstatusAsync(id, req.NuevoEstatus, req.Motivo, Usuario());
            return Json(new { ok = true });
        }
        catch (ArgumentException ex)
        { return BadRequest(new { ok = false, error = ex.Message }); }
    }

    // ---------- Ingresos proyectados ----------
    [HttpGet("api/ingresos-proyectados")]
    public async Task<IActionResult> Ingresos()
    {
        // Restricted users are refused because the totals cover the whole effective company.
        if(Solo() != null) return Forbid();
        var r = await _avanzado.IngresosProyectadosAsync(Emp());
        return Json(new { ok = true, ingresos = r });
    }

    // ---------- Picker de empresas (reutiliza Empresas CRM) ----------
    [HttpGet("api/empresas")]
    public async Task<IActionResult> Empresas([FromQuery] string? q)
    {
        // Lists only ACTIVO companies within the user's scope, then keeps those whose origin
        // equals the effective company; when that company is null, only companies with a null
        // origin pass the filter.
        var todas = await _empresas.ListarAsync(q, null, "ACTIVO", Solo());
        var emp = Emp();
        var lista = todas.Where(e => e.EmpresaOrigen == emp).Select(e => new
        {
            idEmpresa = e.IdEmpresa,
            razonSocial = e.RazonSocial,
            nombreComercial = e.NombreComercial,
            rfc = e.RFC
        });
        return Json(new { ok = true, rows = lista });
    }

    // Enterprise Core / Cero Reingreso: aprobación comercial de la Empresa maestra.
    private async Task SellarEmpresaCrmAsync(int idEmpresa)
    {
        // Without an effective company or a valid id there is nothing to stamp, so the method
        // returns quietly.
        var idEmpresaOrigen = RequestTenant.EmpresaEfectiva(HttpContext);
        if (idEmpresa <= 0 || string.IsNullOrWhiteSpace(idEmpresaOrigen)) return;

        try
        {
            // The context is resolved per request and may be absent, in which case sealing is
            // skipped.
            var svc = HttpContext.RequestServices.GetService(typeof(ICrmDbContext)) as ICrmDbContext;
            if (svc == null) return;
            // The connection is disposed when the method ends, after the bridge call has
            // completed.
            using var cn = svc.OpenConnection();

            await EnlaceComercialPro.Modulos.Crm.Servicios.Soporte.SoporteCrmBridge
                .AprobacionComercialAsync(cn, idEmpresa, idEmpresaOrigen);
        }
        catch
        {
            // El sellado comercial nunca debe romper el guardado de la licencia.
        }
    }

    /// <summary>
    /// Sube el certificado de una licencia mediante el servicio de licencias.
    /// </summary>
    [HttpPost("api/{id:int}/subir-certificado")]
    [Authorize(Policy = "Crm.LicenciasWrite")]
    [ValidateAntiForgeryToken]
    [RequestSizeLimit(15_000_000)]                              // 15 MB
    public async Task<IActionResult> SubirCertificado(int id, IFormFile archivo)
    {
        // An empty upload is rejected before the scope check; the size attribute caps the body at
        // 15,000,000 bytes.
        if (archivo == null || archivo.Length == 0)
            return BadRequest(new { ok = false, error = "No se recibió ningún archivo." });
        if (!await PuedeVerAsync(id)) return NotFound();
        // The stream is disposed only after the service has finished reading it.
        using var stream = archivo.OpenReadStream();
        try
        {
            // The original client file name is passed to the service together with the stream.
            await _avanzado.SubirCertificadoAsync(id, stream, archivo.FileName, Usuario());
            return Json(new { ok = true });
        }
        catch (ArgumentException ex)  { return BadRequest(new { ok = false, error = ex.Message }); }
    }
}
