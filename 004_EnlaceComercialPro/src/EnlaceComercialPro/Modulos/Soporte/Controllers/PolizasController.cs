/*
 * Serves the support-contract (póliza) pages and JSON endpoints under Crm/Polizas: the plan
 * catalogue, creating and editing contracts, logging and adjusting hours, renewals, status
 * changes, emailing a summary, PDF and HTML output, and anonymous verification. Every action on a
 * single contract first calls PuedeVerAsync, and a contract the user may not see gets the same 404
 * as one that does not exist. Role rules for tariffs, dates, deletion, renewal, positive
 * adjustments and some statuses are checked here, and failures return the shared 403 from
 * SoloGerencia. Storage and business rules live in the injected repository and services, and their
 * ArgumentException and InvalidOperationException messages come back to the client as 400
 * responses.
 */
using System.Globalization;
using System.Text;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    /// <summary>
    /// These class-level requirements apply to every action. Actions that also carry
    /// Crm.HelpDeskWrite or Crm.HelpDeskAdmin must pass both policies, because ASP.NET Core
    /// combines stacked Authorize attributes. Verificar alone opts out through AllowAnonymous.
    /// </summary>
    [Authorize(Policy = "Crm.HelpDeskRead")]
    [Route("Crm/Polizas")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CrmHelpDesk.Polizas")]
    public partial class PolizasController : Controller
    {
        /// <summary>
        /// Repository for loading, listing, saving and deleting contracts, and for resolving a
        /// contract's company.
        /// </summary>
        private readonly IPolizasRepository _repo;
        /// <summary>
        /// Service for hour movements, renewals, status changes, linked tickets, expiry lists and
        /// revenue.
        /// </summary>
        private readonly IPolizasAvanzadoService _avanzado;
        /// <summary>
        /// Used for company listings, company records and the per-user company access check when
        /// the user is scoped to their own records.
        /// </summary>
        private readonly IEmpresasRepository _empresas; // scoping
        private readonly IPolizasCatalogoService _catalogo;
        private readonly IPolizaPdfService _pdf;
        /// <summary>
        /// Holds the overtime toggle, read and written under CfgHorasExtra.
        /// </summary>
        private readonly ICrmConfigService _config; // horas extra

        /// <summary>
        /// The value is stored as the literal text "true" or "false". GetConfig reads it with a
        /// default of false, so the setting is off until it is first saved.
        /// </summary>
        private const string CfgHorasExtra = "Polizas.PermitirHorasExtra";

        public PolizasController(IPolizasRepository repo, IPolizasAvanzadoService avanzado, IEmpresasRepository empresas, IPolizasCatalogoService catalogo, IPolizaPdfService pdf, ICrmConfigService config)
        { _repo = repo; _avanzado = avanzado; _empresas = empresas; _catalogo = catalogo; _pdf = pdf; _config = config; }

        /// <summary>
        /// Name written as the author of saved changes and queued emails; "sistema" is used when
        /// the identity has no name.
        /// </summary>
        private string Usuario() => User.Identity?.Name ?? "sistema";
        /// <summary>
        /// A null result is treated as unrestricted access. Any other value makes the actions scope
        /// by the user's own companies or refuse.
        /// </summary>
        private string? Solo() => RequestTenant.UsuarioSoloMios(User);
        /// <summary>
        /// Active company, passed to listings and used to filter the company picker.
        /// </summary>
        private string? Emp() => RequestTenant.EmpresaEfectiva(HttpContext);

        /// <summary>Autoriza ver/operar una póliza concreta comparando la empresa de la póliza contra las autorizadas.</summary>
        private async Task<bool> PuedeVerAsync(int id)
        {
            // The company check always runs first. The per-user check below runs only for users
            // scoped to their own records: it resolves the contract's company and asks the company
            // repository for access. If no company can be resolved, the result is false, so the
            // caller answers 404.
            if (!(await _repo.EmpresaDeAsync(id) is int idEmpPol && await RequestTenant.SolicitudTocaEmpresaAsync(HttpContext, idEmpPol))) return false;
            if (Solo() == null) return true;
            var idE = await _repo.EmpresaDeAsync(id);
            if (idE == null) return false;
            return await _empresas.TieneAccesoAsync(idE.Value, RequestTenant.UsuarioActual(User));
        }

        // ==========================================================
        //  Vistas
        // ==========================================================

        [HttpGet("")]
        public IActionResult Index() { ViewData["TituloSeccion"] = "Pólizas de Soporte"; ViewData["MenuActivo"] = "polizas"; return View(); }

        /// <summary>Gestionar el catálogo de planes/paquetes de póliza.</summary>
        [HttpGet("catalogo")]
        public IActionResult Catalogo() { ViewData["TituloSeccion"] = "Planes de Póliza"; ViewData["MenuActivo"] = "polizas"; return View("Catalogo"); }

        /// <summary>
        /// With no query parameter, soloActivos is true, so only active plans are returned.
        /// </summary>
        [HttpGet("api/catalogo")]
        public async Task<IActionResult> ListarCatalogo([FromQuery] bool soloActivos = true)
            => Json(new { ok = true, rows = await _catalogo.ListarAsync(soloActivos) });

        [HttpGet("api/catalogo/{id:int}")]
        public async Task<IActionResult> GetPlan(int id)
        {
            var p = await _catalogo.GetAsync(id);
            // A missing plan gives a bare 404 rather than the JSON error shape used elsewhere.
            return p == null ? NotFound() : Json(new { ok = true, plan = p });
        }

        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [HttpPost("api/catalogo/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarPlan([FromBody] PolizaPlanDto req)
        {
            // Whitespace-only values count as missing for all three required fields.
            if (string.IsNullOrWhiteSpace(req.Codigo) || string.IsNullOrWhiteSpace(req.Nombre) || string.IsNullOrWhiteSpace(req.TipoPoliza))
                return BadRequest(new { ok = false, error = "Código, nombre y tipo son requeridos." });
            // The id returned by the service is sent back to the client as idPlan.
            var id = await _catalogo.GuardarAsync(req);
            return Json(new { ok = true, idPlan = id });
        }

        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [HttpPost("api/catalogo/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarPlan(int id)
        {
            // No lookup or visibility check happens here; any exception from the service
            // propagates. Otherwise the response is ok.
            await _catalogo.EliminarAsync(id);
            return Json(new { ok = true });
        }

        /// <summary>Configuración de pólizas (toggle de horas extra).</summary>
        [HttpGet("api/config")]
        public async Task<IActionResult> GetConfig()
            => Json(new { ok = true, permitirHorasExtra = await _config.GetBoolAsync(CfgHorasExtra, false) });

        /// <summary>
        /// Request body for the overtime toggle.
        /// </summary>
        public class SetHorasExtraReq { public bool PermitirHorasExtra { get; set; } }
        [Authorize(Policy = "Crm.HelpDeskAdmin")]
        [HttpPost("api/config/horas-extra")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> SetHorasExtra([FromBody] SetHorasExtraReq req)
        {
            // A missing body or a false flag both store "false", so a bad request turns overtime
            // off instead of failing.
            var val = req?.PermitirHorasExtra == true;
            await _config.SetAsync(CfgHorasExtra, val ? "true" : "false", Usuario());
            return Json(new { ok = true, permitirHorasExtra = val });
        }

        [HttpGet("detalle/{id:int}")]
        public async Task<IActionResult> Detalle(int id)
        {
            // The visibility check runs before loading the record, so the record is never read for
            // a user who may not see it.
            if (!await PuedeVerAsync(id)) return NotFound(); // OWASP A01 — solo visibilidad
            var p = await _repo.GetAsync(id);
            if (p == null) return NotFound();
            // The section title uses the contract's Nombre and falls back to TipoPoliza when
            // Nombre is null.
            ViewData["TituloSeccion"] = $"Póliza: {p.Nombre ?? p.TipoPoliza}";
            return View(p);
        }

        // ==========================================================
        //  API
        // ==========================================================

        [HttpGet("api/listar")]
        public async Task<IActionResult> Listar([FromQuery] string? estatus, [FromQuery] int? idEmpresa) =>
            Json(new { ok = true, rows = await _repo.ListarAsync(estatus, idEmpresa, Solo(), Emp()) });

        [HttpGet("api/empresas")]
        public async Task<IActionResult> Empresas([FromQuery] string? q)
        {
            // The repository filters by search text and the user's own-records scope. The
            // remaining result is narrowed below to the active company.
            var lista = await _empresas.ListarAsync(q, null, null, Solo(), null, null);
            var emp = Emp();
            // The comparison ignores case. If Emp() is null, only companies whose EmpresaOrigen is
            // also null pass, because string.Equals(null, null) is true.
            var rows = lista
                .Where(e => string.Equals(e.EmpresaOrigen, emp, StringComparison.OrdinalIgnoreCase))
                .Select(e => new { idEmpresa = e.IdEmpresa, razonSocial = e.RazonSocial, nombreComercial = e.NombreComercial, rfc = e.RFC });
            return Json(new { ok = true, rows });
        }

        [HttpGet("api/{id:int}")]
        public async Task<IActionResult> Get(int id)
        {
            // Same visibility rule as Detalle: both missing and hidden contracts answer 404.
            if (!await PuedeVerAsync(id)) return NotFound(); // OWASP A01
            var p = await _repo.GetAsync(id);
            return p == null ? NotFound() : Json(new { ok = true, poliza = p });
        }

        /// <summary>Acciones de gestión manual reservadas a gerencia (OWASP A01).</summary>
        private IActionResult SoloGerencia(string accion) =>
            StatusCode(403, new { ok = false, error = $"Solo un usuario con rol de Gerencia o Dirección General puede {accion} pólizas. Consulta con un administrador." });

        /// <summary>
        /// A single endpoint creates and edits contracts. A positive IdPoliza means an edit; a null
        /// or non-positive IdPoliza means a new contract. The checks run in order: required fields,
        /// scoping, dates, amounts, normalisation, then the role rules for each path.
        /// </summary>
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        [HttpPost("api/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Guardar([FromBody] PolizaReq req)
        {
            // A non-positive IdEmpresa counts as missing, and so does a whitespace-only
            // TipoPoliza.
            if (req == null || req.IdEmpresa <= 0 || string.IsNullOrWhiteSpace(req.TipoPoliza)) return BadRequest(new { ok = false, error = "Empresa y tipo de póliza son requeridos." });
            // Scoped users must be able to see the contract being edited and must have access to
            // the target company. This stops them from moving a contract to a company they don't
            // own.
            if (Solo() != null)
            {
                // The `is > 0` pattern skips this check both for new contracts and for a null id.
                if (req.IdPoliza is > 0 && !await PuedeVerAsync(req.IdPoliza.Value)) return NotFound(); // OWASP A01
                if (!await _empresas.TieneAccesoAsync(req.IdEmpresa, RequestTenant.UsuarioActual(User))) return Forbid(); // empresa ajena
            }
            // These active-company checks run for every user, scoped or not. An edit of a hidden
            // contract gives 404; a target company outside the active scope gives 403.
            if (req.IdPoliza is > 0 && !(await _repo.EmpresaDeAsync(req.IdPoliza.Value) is int idEmpPol && await RequestTenant.SolicitudTocaEmpresaAsync(HttpContext, idEmpPol))) return NotFound();
            if (!await RequestTenant.SolicitudTocaEmpresaAsync(HttpContext, req.IdEmpresa)) return Forbid();
            // Las fechas se comparan por día.
            if (req.FechaVencimiento.Date <= req.FechaInicio.Date) return BadRequest(new { ok = false, error = "La fecha de efectiva debe ser estrictamente anterior a la vigencia." });
            // Comparisons with a null decimal are false, so the explicit null alternatives keep
            // missing tariffs valid. With TarifaMensual = -5 the first branch is false and the
            // second is false, so the request is rejected.
            if (req.HorasTotales < 0 || !(req.TarifaMensual >= 0 || req.TarifaMensual == null) || !(req.TarifaHoraExtra >= 0 || req.TarifaHoraExtra == null))
                return BadRequest(new { ok = false, error = "Las horas y tarifas no pueden ser negativas." });
            // The billing cycle is trimmed and upper-cased, so " mensual " is stored as "MENSUAL".
            // Blank values become null.
            req.CicloFacturacion = string.IsNullOrWhiteSpace(req.CicloFacturacion) ? null : req.CicloFacturacion.Trim().ToUpperInvariant();
            // Allowed initial statuses for new contracts only. Edits keep the stored status.
            var estatusesValidos = new[] { "ACTIVO", "PENDIENTE_RENOVACION", "AGOTADO", "INACTIVO", "VENCIDO", "SUSPENDIDO" };
            if (req.IdPoliza is > 0)
            {
                // Loads the stored tariffs, status and dates so the requested values can be
                // compared against them.
                var datos = await _repo.DatosEdicionAsync(req.IdPoliza.Value);
                if (datos == null) return NotFound();
                // Null stored tariffs count as 0, so going from null to 0 is not a change. For
                // dates, a null stored date never equals the requested date, so a non-manager
                // editing a contract whose stored dates are missing is refused.
                var (tarifaAnt, tarifaHoraExtraAnt, estatusAnt, inicioAnt, venceAnt) = datos.Value;
                // Any status sent in the body is discarded. Status changes go only through
                // CambiarEstatus.
                req.Estatus = estatusAnt ?? "ACTIVO"; // el estatus no se cambia por Guardar
                // Solo gerencia edita las tarifas.
                if (!User.TieneRol(Roles.Gerencial) && ((tarifaAnt ?? 0) != (req.TarifaMensual ?? 0) || (tarifaHoraExtraAnt ?? 0) != (req.TarifaHoraExtra ?? 0)))
                    return SoloGerencia("editar");
                // Solo gerencia puede mover las fechas de vigencia.
                if (!User.TieneRol(Roles.Gerencial) && (inicioAnt?.Date != req.FechaInicio.Date || venceAnt?.Date != req.FechaVencimiento.Date))
                    return SoloGerencia("ajustar fechas de vigencia de");
            }
            else
            {
                // A blank status defaults to ACTIVO. Otherwise the value is trimmed and
                // upper-cased before being checked against the allowed list.
                req.Estatus = string.IsNullOrWhiteSpace(req.Estatus) ? "ACTIVO" : req.Estatus.Trim().ToUpperInvariant();
                if (!estatusesValidos.Contains(req.Estatus)) return BadRequest(new { ok = false, error = "Estatus inválido." });
                // Non-managers may create contracts only with the remaining allowed statuses, for
                // example ACTIVO or SUSPENDIDO.
                if ((req.Estatus == "INACTIVO" || req.Estatus == "AGOTADO") && !User.TieneRol(Roles.Gerencial))
                    return SoloGerencia("registrar con ese estatus una póliza nueva");
                // A null tariff compares as false, so non-managers may leave the monthly tariff
                // empty or set it to 0, but not to a positive amount.
                if (!User.TieneRol(Roles.Gerencial) && (req.TarifaMensual > 0))
                    return SoloGerencia("registrar la tarifa mensual de una póliza nueva");
            }
            try
            {
                // The repository returns the contract id. Its validation errors arrive as the two
                // exception types below and become 400 responses.
                var id = await _repo.GuardarAsync(req, Usuario());
                return Json(new { ok = true, idPoliza = id });
            }
            catch (ArgumentException ae) { return BadRequest(new { ok = false, error = ae.Message }); }
            catch (InvalidOperationException ioe) { return BadRequest(new { ok = false, error = ioe.Message }); }
        }

        [Authorize(Policy = "Crm.HelpDeskWrite")]
        [HttpPost("api/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Eliminar(int id)
        {
            // Visibility is checked before role, so a manager asking for a hidden contract still
            // gets 404 rather than 403.
            if (!await PuedeVerAsync(id)) return NotFound(); // OWASP A01
            if (!User.TieneRol(Roles.Gerencial)) return SoloGerencia("eliminar");
            // An InvalidOperationException from the repository refuses the delete and its message
            // is returned as a 400.
            try { await _repo.EliminarAsync(id); return Json(new { ok = true }); }
            catch (InvalidOperationException ioe) { return BadRequest(new { ok = false, error = ioe.Message }); }
        }

        [HttpGet("api/{id:int}/movimientos")]
        public async Task<IActionResult> Movimientos(int id)
        {
            // Returns the contract's hour movements after the same visibility check as the other
            // single-contract reads.
            if (!await PuedeVerAsync(id)) return NotFound(); // OWASP A01
            return Json(new { ok = true, movimientos = await _avanzado.ListarMovimientosAsync(id) });
        }

        /// <summary>Consumo manual de horas con desglose; si se indica ticket, debe pertenecer a la empresa de la póliza.</summary>
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        [HttpPost("api/{id:int}/consumir")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Consumir(int id, [FromBody] ConsumirHorasReq req, [FromServices] EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia.IPolizaLicenciaService polLic)
        {
            // Visibility is checked before the body is inspected, so hidden contracts answer 404
            // even when the body is malformed.
            if (!await PuedeVerAsync(id)) return NotFound();
            if (req == null) return BadRequest(new { ok = false, error = "Cuerpo inválido." });
            try
            {
                // A ticket is validated only when a positive IdTicket is supplied. Without one,
                // the hours are logged against the contract alone.
                if (req.IdTicket is > 0)
                {
                    // Validar ANTES de consumir que el ticket pertenezca a la empresa de la póliza.
                    var empPoliza = await _repo.EmpresaDeAsync(id);
                    var empTicket = await polLic.EmpresaDelTicketAsync(req.IdTicket.Value);
                    // If either company cannot be resolved, the request is refused, as it is when
                    // the two companies differ. A ticket from another client's company can never
                    // be charged to this contract.
                    if (empPoliza == null || empTicket == null || empTicket.Value != empPoliza.Value)
                        return BadRequest(new { ok = false, error = $"El ticket #{req.IdTicket.Value} no pertenece a esta póliza." });
                    // The service's further checks on the ticket and the hours must pass before
                    // anything is consumed. A failure here surfaces through the catch blocks.
                    await _avanzado.ValidarConsumoManualTicketAsync(req.IdTicket.Value, req.Horas);
                }
                // The result splits the logged hours into covered, overtime and uncovered amounts.
                var r = await _avanzado.ConsumirHorasDetalleAsync(id, req, Usuario());
                // Uncovered hours take precedence in the message. With 3 covered and 2 uncovered
                // hours, the text names both numbers. With only overtime, it names the overtime.
                // With neither, aviso is null.
                var msg = r.HorasNoCubiertas > 0
                    ? $"Se registraron {r.HorasCubiertas} horas cubiertas y {r.HorasNoCubiertas} en horas extra."
                    : (r.HorasExtra > 0 ? $"{r.HorasExtra} horas se registraron como horas extra." : null);
                return Json(new { ok = true, idMovimiento = r.IdMovimiento, horasCubiertas = r.HorasCubiertas, horasExtra = r.HorasExtra, horasNoCubiertas = r.HorasNoCubiertas, aviso = msg });
            }
            catch (ArgumentException ae) { return BadRequest(new { ok = false, error = ae.Message }); }
            catch (InvalidOperationException ioe) { return BadRequest(new { ok = false, error = ioe.Message }); }
        }

        [Authorize(Policy = "Crm.HelpDeskWrite")]
        [HttpPost("api/{id:int}/renovar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Renovar(int id, [FromBody] RenovarPolizaReq req)
        {
            // The checks run in order: visibility, then manager role, then body. A non-manager
            // sending an empty body gets 403, not 400.
            if (!await PuedeVerAsync(id)) return NotFound(); // OWASP A01
            if (!User.TieneRol(Roles.Gerencial)) return SoloGerencia("renovar");
            if (req == null) return BadRequest(new { ok = false, error = "Cuerpo inválido." });
            try
            {
                // The value returned by the service is sent back to the client as idMovimiento.
                var nuevoId = await _avanzado.RenovarAsync(id, req, Usuario());
                return Json(new { ok = true, idMovimiento = nuevoId });
            }
            catch (ArgumentException ae) { return BadRequest(new { ok = false, error = ae.Message }); }
            catch (InvalidOperationException ioe) { return BadRequest(new { ok = false, error = ioe.Message }); }
        }

        [Authorize(Policy = "Crm.HelpDeskWrite")]
        [HttpPost("api/{id:int}/ajustar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Ajustar(int id, [FromBody] AjustarHorasReq req)
        {
            // Visibility is checked first, then the body, then the role rule for positive
            // adjustments.
            if (!await PuedeVerAsync(id)) return NotFound();
            if (req == null) return BadRequest(new { ok = false, error = "Cuerpo inválido." });
            // Un ajuste positivo de horas solo lo hace gerencia.
            if (req.HorasAjuste > 0 && !User.TieneRol(Roles.Gerencial))
                return SoloGerencia("ajustar horas / corregir el consumo previo de");
            try
            {
                // Zero or negative adjustments, for example -1.5, reach the service for any
                // writer. +2 from a non-manager was already refused above.
                var idMov = await _avanzado.AjustarHorasAsync(id, req, Usuario());
                return Json(new { ok = true, idMovimiento = idMov });
            }
            catch (ArgumentException ae) { return BadRequest(new { ok = false, error = ae.Message }); }
            catch (InvalidOperationException ioe) { return BadRequest(new { ok = false, error = ioe.Message }); }
        }

        [Authorize(Policy = "Crm.HelpDeskWrite")]
        [HttpPost("api/{id:int}/estatus")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> CambiarEstatus(int id, [FromBody] CambiarEstatusPolizaReq req)
        {
            if (!await PuedeVerAsync(id)) return NotFound(); // OWASP A01
            if (req == null || string.IsNullOrWhiteSpace(req.NuevoEstatus)) return BadRequest(new { ok = false, error = "Estatus requerido." });
            // The role check uses a trimmed, upper-cased copy, so " inactivo " also needs the
            // manager role.
            var destino = req.NuevoEstatus.Trim().ToUpperInvariant();
            if ((destino == "INACTIVO" || destino == "AGOTADO") && !User.TieneRol(Roles.Gerencial))
                return SoloGerencia(destino == "INACTIVO" ? "desactivar" : "marcar como agotada");
            try
            {
                // The service receives req.NuevoEstatus as sent, together with the reason and the
                // acting user.
                await _avanzado.CambiarEstatusAsync(id, req.NuevoEstatus, req.Motivo, Usuario());
                return Json(new { ok = true });
            }
            catch (ArgumentException ae) { return BadRequest(new { ok = false, error = ae.Message }); }
            catch (InvalidOperationException ioe) { return BadRequest(new { ok = false, error = ioe.Message }); }
        }

        /// <summary>
        /// Request body for emailing; both fields are optional.
        /// </summary>
        public class EnviarPolizaCorreoReq
        {
            public string? Destinatario { get; set; }
            public string? Mensaje { get; set; }
        }

        /// <summary>Envía el resumen de la póliza por correo (encolado vía el outbox). Sin rol de gerencia, el destinatario debe ser un correo de la empresa de la póliza; el mensaje se escapa como texto.</summary>
        [Authorize(Policy = "Crm.HelpDeskWrite")]
        [HttpPost("api/{id:int}/enviar-correo")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EnviarCorreo(int id, [FromBody] EnviarPolizaCorreoReq req, [FromServices] IOutboxService outbox, [FromServices] ICrmDbContext crmDb, [FromServices] Microsoft.Extensions.Configuration.IConfiguration cfg, [FromServices] ITiempoService tiempo)
        {
            // Visibility is checked before anything is read or queued.
            if (!await PuedeVerAsync(id)) return NotFound();
            var p = await _repo.GetAsync(id);
            if (p == null) return NotFound();
            // The prospect id only links the queued email to a CRM prospect. If the lookup fails,
            // the email is sent without that link.
            int? idProspecto;
            try
            {
                using var db = crmDb.OpenConnection();
                idProspecto = await db.ObtenerIdProspectoPorEmpresaAsync(p.IdEmpresa); // vincula con un prospecto del CRM si la empresa lo tiene
            }
            catch { idProspecto = null; } // best-effort: si falla la búsqueda, el correo se manda igual, sin vincular prospecto
            // An explicit recipient is trimmed. When none is given, the company's stored email is
            // used.
            var destinatario = req?.Destinatario?.Trim();
            if (string.IsNullOrWhiteSpace(destinatario))
            {
                var empresa = await _empresas.GetAsync(p.IdEmpresa);
                destinatario = empresa?.Email;
            }
            // The only format check is the presence of '@'.
            if (string.IsNullOrWhiteSpace(destinatario) || !destinatario.Contains('@')) return BadRequest(new { ok = false, error = "No se encontró un correo válido para esta póliza; indícalo en el campo Destinatario del modal." });
            // Sin rol de gerencia, el destinatario debe ser un correo de la empresa de la póliza (el de su expediente o el de sus contactos).
            if (!User.TieneRol(Roles.Gerencial))
            {
                // Case-insensitive, so an address typed with different capitals still matches the
                // stored one.
                var correosPermitidos = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                var empresaOrigen = await _empresas.GetAsync(p.IdEmpresa);
                // The company's own email is allowed first, so a request that relied on the
                // default recipient always passes this check.
                if (!(string.IsNullOrWhiteSpace(empresaOrigen?.Email))) correosPermitidos.Add(empresaOrigen!.Email.Trim());
                try
                {
                    using var db = crmDb.OpenConnection();
                    // Contact addresses are added when the lookup works. If it fails, only the
                    // company email is allowed.
                    foreach (var c in await db.ListarContactosEmpresaTicketAsync(p.IdEmpresa)) if (!string.IsNullOrWhiteSpace(c)) correosPermitidos.Add(c.Trim());
                }
                catch { /* best-effort: si falla la búsqueda de contactos, cae al correo de la empresa solo */ }
                // The trimmed recipient must match one of the collected addresses exactly, apart
                // from case.
                if (!correosPermitidos.Contains(destinatario))
                    return BadRequest(new { ok = false, error = "El destinatario debe ser un correo de la empresa de esta póliza (el registrado en su expediente o el de su contacto principal legado)." });
            }
            // Tope del mensaje en el servidor.
            if (req?.Mensaje?.Length > 5385) req.Mensaje = req.Mensaje.Substring(0, 5385);
            // The portal link is optional. It is built only when the summary lookup succeeds with
            // a token and a public base URL is available.
            string? linkPortal = null;
            try
            {
                var (ok, token, _) = await _pdf.ObtenerResumenAsync(id);
                // The trailing slash is removed so that joining with /s/p/{id} gives exactly one
                // slash.
                var baseUrl = Request.ObtenerBaseUrlPublica(cfg)?.TrimEnd('/');
                if (ok && !string.IsNullOrEmpty(token) && !string.IsNullOrEmpty(baseUrl))
                    linkPortal = $"{baseUrl}/s/p/{id}?t={token}";
            }
            catch { /* best-effort: el correo se manda igual sin el link si falla */ }
            // Los tickets vinculados se incluyen con su actividad registrada.
            List<EnlaceComercialPro.Modulos.Soporte.Modelos.TicketVinculadoDto>? tickets = null;
            Dictionary<int, List<EnlaceComercialPro.Modulos.Soporte.Modelos.TiempoLogItem>>? actividades = null;
            // Unlike the other lookups, this call has no try block, so a failure here ends the
            // request before anything is queued.
            tickets = (await _avanzado.TicketsVinculadosAsync(id)).ToList();
            actividades = new Dictionary<int, List<EnlaceComercialPro.Modulos.Soporte.Modelos.TiempoLogItem>>();
            foreach (var tk in tickets)
            {
                try
                {
                    var (tareas, _) = await tiempo.ListarPorTicketAsync(tk.IdTicket);
                    // Only tickets with at least one activity get an entry. A missing key makes
                    // the HTML show the "no activity" note for that ticket.
                    if (tareas.Count > 0) actividades[tk.IdTicket] = tareas.ToList();
                }
                catch { /* best-effort: si falla el detalle de un ticket, queda sin lista */ }
            }
            // The email is queued, not sent here. It carries a plain-text summary with dates in
            // dd/MM/yyyy form and the HTML built below, with no movement list.
            await outbox.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = destinatario!,
                Asunto = $"Póliza {p.Nombre ?? p.TipoPoliza}",
                CuerpoTexto = $"Resumen de tu póliza ({p.Nombre ?? p.TipoPoliza}): vigente del {p.FechaInicio:dd/MM/yyyy} al {p.FechaVencimiento:dd/MM/yyyy}." + (linkPortal != null ? $" Consulta el detalle completo en tu portal: {linkPortal}" : ""),
                CuerpoHtml = ArmarCorreoPoliza(p, req?.Mensaje, linkPortal, null, tickets, actividades),
                IdProspecto = idProspecto,
            }, Usuario());
            // Returns the recipient that was actually used, which may be the company's default
            // address.
            return Json(new { ok = true, destinatario });
        }

        /// <summary>
        /// Builds the HTML email body as one string. Text from the contract, tickets and the user's
        /// message passes through Esc before insertion; the fixed styles and the formatted numbers
        /// and dates do not.
        /// </summary>
        private static string ArmarCorreoPoliza(PolizaSoporte p, string? mensaje, string? link, List<EnlaceComercialPro.Modulos.Soporte.Modelos.PolizaMovimientoDto>? movs = null, List<EnlaceComercialPro.Modulos.Soporte.Modelos.TicketVinculadoDto>? tks = null, Dictionary<int, List<EnlaceComercialPro.Modulos.Soporte.Modelos.TiempoLogItem>>? actividades = null)
        {
            // Blank values become an em dash before sanitising, so empty fields never leave empty
            // cells.
            static string Esc(string? s) => EnlaceComercialPro.Filters.SecurityHelper.SanitizeHtml(string.IsNullOrWhiteSpace(s) ? "—" : s);
            // A null amount counts as 0 and is formatted as es-MX currency, so 1500 becomes
            // "$1,500.00".
            static string Dinero(decimal? d) => d.GetValueOrDefault().ToString("C2", CultureInfo.GetCultureInfo("es-MX"));
            // Both cells are inserted without escaping, so callers pass values that have already
            // gone through Esc or are numbers or dates.
            static string Fila(string k, string v) => $"<tr><td style=\"padding:4px 8px;color:#64748b\">{k}</td><td style=\"padding:4px 8px\">{v}</td></tr>";
            // Activities with no type are labelled OPERACION.
            static string TipoActividad(string? tp) => string.IsNullOrWhiteSpace(tp) ? "OPERACION" : tp;

            // Null included hours count as 0. The remainder can go negative when more hours were
            // consumed than included.
            var horasIncl = p.HorasTotales ?? 0;
            var restante = horasIncl - p.HorasConsumidas;

            var sb = new StringBuilder();
            sb.Append("<html><body style=\"font-family:Arial,sans-serif\">");
            sb.Append("<div style=\"border-bottom:3px solid #1e7a6e;padding-bottom:10px;margin-bottom:12px\"><h2 style=\"margin:0;color:#1e7a6e\">Póliza de Soporte</h2></div>");
            sb.Append($"<div style=\"font-weight:700\">{Esc(p.EmpresaRazon)}</div>");
            sb.Append($"<div style=\"font-weight:700;margin-top:4px\">{Esc(p.Nombre ?? p.TipoPoliza)}</div>");
            sb.Append($"<p style=\"margin:4px 0;color:#475569;font-size:13px\">{Esc(p.TipoPoliza)}{(string.IsNullOrEmpty(p.NivelSoporte) ? "" : " · " + Esc(p.NivelSoporte))} · {Esc(p.Estatus)}</p>");
            if (!string.IsNullOrWhiteSpace(mensaje)) sb.Append($"<div style=\"color:#444;margin:12px 0\">{Esc(mensaje)}</div>");
            sb.Append("<table style=\"border-collapse:collapse;width:100%;margin-top:12px\">");
            sb.Append(Fila("Empresa", Esc(p.EmpresaRazon)));
            sb.Append(Fila("RFC", Esc(p.EmpresaRfc)));
            sb.Append(Fila("Vigencia", $"{p.FechaInicio:dd/MM/yyyy} al {p.FechaVencimiento:dd/MM/yyyy}"));
            sb.Append(Fila("Ciclo de facturación", Esc(p.CicloFacturacion)));
            sb.Append(Fila("Tarifa", Dinero(p.TarifaMensual) + (string.IsNullOrEmpty(p.CicloFacturacion) ? "" : " / " + Esc(p.CicloFacturacion))));
            if (!string.IsNullOrEmpty(p.Cobertura)) sb.Append(Fila("Cobertura", Esc(p.Cobertura)));
            // The remainder is clamped at zero. With 10 included and 12.5 consumed, the row reads
            // "12.5 / 10 h consumidas (0.0 h restantes)". When no hours are included, only the
            // consumed hours are shown.
            sb.Append(Fila("Horas", horasIncl <= 0
                ? $"Sin horas incluidas · {p.HorasConsumidas:0.0#} h consumidas"
                : $"{p.HorasConsumidas:0.0#} / {horasIncl} h consumidas ({Math.Max(0m, restante):0.0#} h restantes)"));
            sb.Append(Fila("Renovaciones", p.Renovaciones.ToString()));
            sb.Append("</table>");
            // The ticket section appears only when at least one linked ticket was passed in.
            if (tks != null && tks.Count > 0)
            {
                sb.Append($"<p style=\"margin-top:12px\">Se registraron las siguientes actividades vinculadas ({tks.Count} tickets):</p>");
                foreach (var tk in tks)
                {
                    sb.Append("<div style=\"border:1px solid #e8edf2;border-radius:6px;padding:10px;margin-bottom:8px\">");
                    sb.Append("<div style=\"height:3px;background:#1e7a6e;border-radius:2px;margin-bottom:6px\"></div>");
                    sb.Append($"<p style=\"margin:0;font-weight:700\">Ticket #{tk.IdTicket} · {Esc(tk.Titulo)}</p>");
                    sb.Append($"<p style=\"margin:0;font-size:12px;color:#64748b\">Estado: {Esc(tk.Estado)} · {tk.HorasConsumidas:0.##} h</p>");
                    sb.Append("<div style=\"height:6px\"></div>");
                    // Each ticket lists its logged activities when any exist; otherwise a grey
                    // note is shown instead.
                    if (actividades != null && actividades.TryGetValue(tk.IdTicket, out var acts) && acts.Count > 0)
                    {
                        sb.Append("<p style=\"margin:6px 0 2px;font-size:13px;font-weight:700;color:#334155\">Actividad registrada:</p>");
                        sb.Append("<table style=\"width:100%;border-collapse:collapse\">");
                        foreach (var a in acts)
                        {
                            // Minutes are converted to hours in decimal, so 90 minutes shows as
                            // "1.5 h".
                            var horasActividad = a.MinutosCalculados / 60m;
                            sb.Append("<tr><td style=\"border-left:3px solid #3b82f6;padding:6px 10px;background:#f8fbff\">");
                            // The UTC timestamp is converted with the server's local time zone
                            // before only the date is printed.
                            sb.Append($"<p style=\"margin:0;font-size:12px;color:#64748b\">{a.FechaCreacionUtc.ToLocalTime():dd/MM/yyyy}</p>");
                            sb.Append($"<p style=\"margin:0;font-size:12px;color:#64748b\">{Esc(TipoActividad(a.TipoActividad))}</p>");
                            sb.Append($"<p style=\"margin:2px 0 0\">{Esc(a.Descripcion)}</p>");
                            sb.Append($"<p style=\"margin:2px 0 0;font-size:12px;color:#334155\">{horasActividad:0.##} h</p>");
                            sb.Append("</td></tr>");
                        }
                        sb.Append("</table>");
                    }
                    else sb.Append("<p style=\"margin:6px 0 0;font-size:12px;color:#94a3b8\">Sin actividad registrada al cierre de la póliza.</p>");
                    sb.Append("</div>");
                }
            }
            // The link is sanitised before it goes into the href attribute, and the button appears
            // only when a link was built.
            if (!string.IsNullOrEmpty(link))
                sb.Append($"<p style=\"margin:16px 0\"><a href=\"{EnlaceComercialPro.Filters.SecurityHelper.SanitizeHtml(link)}\" style=\"background:#1e7a6e;color:#fff;padding:10px 16px;border-radius:6px;text-decoration:none;display:inline-block\">Ver póliza en el portal</a></p>");
            sb.Append("<p style=\"color:#888;font-size:11px\">LANLAVO Enlace Comercial</p></body></html>");
            return sb.ToString();
        }

        [HttpGet("api/proximas-vencer")]
        public async Task<IActionResult> ProximasVencer([FromQuery] int dias = 30)
        {
            // Scoped users are refused outright, because this list is built only from the active
            // company.
            if (Solo() != null) return Forbid(); // OWASP A01
            // With no query parameter, dias defaults to 30.
            return Json(new { ok = true, rows = await _avanzado.ProximasAVencerAsync(dias, Emp()) });
        }

        [HttpGet("api/{id:int}/tickets-vinculados")]
        public async Task<IActionResult> TicketsVinculados(int id)
        {
            // Returns the tickets linked to the contract, the same list used to build the email.
            if (!await PuedeVerAsync(id)) return NotFound(); // OWASP A01
            return Json(new { ok = true, tickets = await _avanzado.TicketsVinculadosAsync(id) });
        }

        // ==========================================================
        //  PDF, preview y verificación pública
        // ==========================================================

        /// <summary>PDF del resumen de la póliza (autenticado y autorizado). Si no se puede generar el PDF, devuelve el documento HTML.</summary>
        [HttpGet("api/{id:int}/pdf")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> DescargarPdf(int id, bool descargar = true)
        {
            // PDF generation is tried first. When it yields nothing, the HTML render is used
            // instead, and only when both fail is the answer 404.
            if (!await PuedeVerAsync(id)) return NotFound();
            var pdf = await _pdf.GenerarPdfAsync(id);
            if (pdf != null)
            {
                // By default the PDF downloads as an attachment named with the contract id.
                if (descargar) return File(pdf, "application/pdf", $"poliza-{id}.pdf");
                // With descargar=false, the header is set to inline so the browser shows the PDF
                // instead of saving it.
                Response.Headers["Content-Disposition"] = $"inline; filename=\"Poliza_{id}_UG9saXphX3tpZH0=.pdf\"";
                return File(pdf, "application/pdf");
            }
            // Fallback: el documento HTML (imprimible / guardable como PDF desde el navegador).
            var html = await _pdf.RenderHtmlAsync(id);
            if (html == null) return NotFound();
            // The HTML is returned as UTF-8 so the browser can print it or save it as PDF.
            return Content(html, "text/html; charset=utf-8");
        }

        /// <summary>Vista HTML del mismo documento del PDF. Autorizada (no pública).</summary>
        [HttpGet("api/{id:int}/preview")]
        public async Task<IActionResult> PreviewHtml(int id)
        {
            // The same visibility rule as the PDF applies; the HTML render is returned without
            // trying a PDF.
            if (!await PuedeVerAsync(id)) return NotFound();
            var html = await _pdf.RenderHtmlAsync(id);
            if (html == null) return NotFound();
            return Content(html, "text/html; charset=utf-8");
        }

        /// <summary>Verificación pública del PDF: confirma con el código de verificación (HMAC) que la póliza es auténtica. Anónima (sin login).</summary>
        [Microsoft.AspNetCore.Authorization.AllowAnonymous]
        [HttpGet("verificar/{id:int}/{hmac}")]
        public async Task<IActionResult> Verificar(int id, string hmac)
        {
            // Anonymous endpoint. The HMAC is checked only when the summary reports the contract
            // as current, because && short-circuits. A non-current contract is shown as not
            // authentic without verifying the code.
            var (vigente, _, v) = await _pdf.ObtenerResumenAsync(id);
            var autentico = vigente && await _pdf.VerificarHmacAsync(id, hmac);
            // The view gets the id and the code as supplied, plus the result under two keys.
            ViewData["AutenticoSello"] = autentico;
            ViewData["IdPolizaPublico"] = id;
            ViewData["HmacTokenPublico"] = hmac;
            ViewData["ErrorVerificacion"] = null;
            ViewData["Valido"] = autentico;
            // Summary details go to the view only when the check passed, so a failed check exposes
            // nothing about the contract.
            ViewData["Verificacion"] = autentico ? v : null;
            return View("Verificar");
        }

        /// <summary>Ingresos proyectados de las pólizas de la empresa activa.</summary>
        [HttpGet("api/ingresos-proyectados")]
        public async Task<IActionResult> Ingresos()
        {
            // Scoped users are refused, because the projection covers every contract of the active
            // company.
            if (Solo() != null) return Forbid();
            return Json(new { ok = true, ingresos = await _avanzado.IngresosProyectadosAsync(Emp()) });
        }
    }
}
