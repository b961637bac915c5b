/*
 * Serves the CRM configuration page and the JSON endpoints behind it, covering CRM catalogs and
 * support catalogs on one screen. Every list action passes its query flags to one of two services
 * and wraps the result as { ok, rows }. Every save action first checks the DTO and normalizes it
 * in place, then calls the service. On the first rule that fails, it returns status 400 with { ok
 * = false, error }. All POST requests pass through OnActionExecuting before the action body runs,
 * so writes need both the class-level read policy and the manage permission.
 */
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Datos;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Controllers
{
    /// <summary>
    /// All routes sit under Crm/Configuracion. The class-level policy, permission and module
    /// attributes apply to every action, reads and writes alike; the extra manage permission for
    /// writes is enforced separately in OnActionExecuting.
    /// </summary>
    [Authorize(Policy = "Crm.ConfiguracionRead")]
    [Route("Crm/Configuracion")]
    [RequiresPermission("CrmConfiguracion.General")]
    [ModuloActivo("MOD_CRM")]
    public class ConfiguracionCrmController : Controller
    {
        /// <summary>
        /// CRM-side catalogs: stages, close reasons, activity templates and approval rules.
        /// </summary>
        private readonly IConfiguracionCrmService _svc;
        /// <summary>
        /// Support-side catalogs: contract types, the license product catalog and SLA rules.
        /// </summary>
        private readonly ISoporteConfiguracionService _soporte;

        /// <summary>
        /// Only the two catalog services come through the constructor. The e-mail template service
        /// and the database context are resolved per action through [FromServices].
        /// </summary>
        public ConfiguracionCrmController(IConfiguracionCrmService svc, ISoporteConfiguracionService soporte)
        {
            _svc = svc;
            _soporte = soporte;
        }

        // Las acciones de escritura exigen permiso de gestión de la configuración.
        public override void OnActionExecuting(ActionExecutingContext context)
        {
            // The guard keys on the HTTP verb, not on the action. GET endpoints and Index pass
            // with the class-level read policy alone, while every POST here needs the manage
            // permission.
            var metodo = context.HttpContext.Request.Method;
            if (HttpMethods.IsPost(metodo) || HttpMethods.IsPut(metodo) || HttpMethods.IsDelete(metodo))
            {
                if (!User.CheckAdminOrPermiso(EcpPermisos.CrmConfiguracion.Gestionar))
                {
                    // Assigning context.Result short-circuits the pipeline, so the action never
                    // executes. The 403 body keeps the same { ok, error } shape the page reads
                    // from the other endpoints.
                    context.Result = new ObjectResult(new { ok = false, error = "Sin permiso para esta acción" }) { StatusCode = 403 };
                    return;
                }
            }

            // Without this call the controller's default action-executing behavior would be
            // skipped for requests that pass the guard.
            base.OnActionExecuting(context);
        }

        [HttpGet("")]
        public IActionResult Index()
        {
            // Only the shell view is returned here; the page loads its data afterwards from the
            // api/... endpoints below.
            ViewData["Title"] = "Configuración CRM";
            ViewBag.Modulo = "Crm";
            return View("~/Views/Crm/Configuracion/Index.cshtml");
        }

        #region Etapas

        [HttpGet("api/etapas")]
        public async Task<IActionResult> ListarEtapas([FromQuery] bool soloActivas = true)
        {
            // soloActivas defaults to true, so a caller must pass false explicitly to see inactive
            // stages.
            var data = await _svc.ListarEtapasAsync(soloActivas);
            return Json(new { ok = true, rows = data });
        }

        /// <summary>
        /// Accepts only a '#' followed by exactly six hex digits, after trimming. For example, "
        /// #1A2b3C " becomes "#1A2b3C", while "#FFF" or "red" become null. Callers choose the
        /// fallback: stages keep null, while contract types and license products substitute a
        /// default color.
        /// </summary>
        private static string? ColorSeguro(string? c)
        {
            if (string.IsNullOrWhiteSpace(c)) return null;
            if (!Regex.IsMatch(c.Trim(), "^#[0-9A-Fa-f]{6}$")) return null;
            return c.Trim();
        }

        [HttpPost("api/etapas/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarEtapa([FromBody] EtapaCrmDto e)
        {
            if (string.IsNullOrWhiteSpace(e.Nombre))
                return BadRequest(new { ok = false, error = "El nombre es requerido" });
            // Both bounds are inclusive, so 0 and 100 are both accepted.
            if (e.Probabilidad < 0 || e.Probabilidad > 100)
                return BadRequest(new { ok = false, error = "La probabilidad debe estar entre 0 y 100" });
            // The two terminal flags are mutually exclusive. Either one alone, or neither, is
            // allowed.
            if (e.EsGanada && e.EsPerdida)
                return BadRequest(new { ok = false, error = "Una etapa no puede ser ganada y perdida al mismo tiempo" });
            // A null SlaDias means no SLA. Any value given must be from 1 to 365, so 0 and 400 are
            // both rejected here.
            if (e.SlaDias.HasValue && (e.SlaDias.Value <= 0 || e.SlaDias.Value > 365))
                return BadRequest(new { ok = false, error = "El SLA en días debe estar entre 0 (sin SLA) y 365" });

            // The limit is measured on the trimmed text, so leading or trailing spaces don't count
            // toward the 100 characters.
            if (e.Nombre.Trim().Length > 100)
                return BadRequest(new { ok = false, error = "El nombre no puede exceder 100 caracteres." });

            // A malformed color is dropped silently to null rather than rejected, so the stage is
            // saved without a color.
            e.ColorHex = ColorSeguro(e.ColorHex);

            try
            {
                // Only ArgumentException is turned into a 400 with its message. Any other
                // exception from the service propagates out of the action.
                var id = await _svc.GuardarEtapaAsync(e);
                return Json(new { ok = true, idEtapa = id });
            }
            catch (ArgumentException ex)
            {
                // Las validaciones de negocio (SP) llegan como ArgumentException y se muestran tal cual.
                return BadRequest(new { ok = false, error = ex.Message });
            }
        }

        [HttpPost("api/etapas/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarEtapa(int id)
        {
            try
            {
                // Business-rule failures from the delete arrive as ArgumentException and are shown
                // to the user as they come.
                await _svc.EliminarEtapaAsync(id);
                return Json(new { ok = true });
            }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
        }

        #endregion

        #region Motivos

        [HttpGet("api/motivos")]
        public async Task<IActionResult> ListarMotivos([FromQuery] string? tipo, [FromQuery] bool soloActivos = true)
        {
            // tipo may be null and is passed through unchanged to the service.
            var data = await _svc.ListarMotivosAsync(tipo, soloActivos);
            return Json(new { ok = true, rows = data });
        }

        [HttpPost("api/motivos/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarMotivo([FromBody] MotivoCierreDto m)
        {
            if (string.IsNullOrWhiteSpace(m.Nombre))
                return BadRequest(new { ok = false, error = "El nombre es requerido" });
            // The comparison is exact and case-sensitive. Only "Ganada" or "Perdida" pass;
            // "ganada" or a null Tipo is rejected.
            if (m.Tipo != "Ganada" && m.Tipo != "Perdida")
                return BadRequest(new { ok = false, error = "Tipo inválido" });

            // This save has no catch block, so any service exception propagates as an unhandled
            // error.
            var id = await _svc.GuardarMotivoAsync(m);
            return Json(new { ok = true, idMotivo = id });
        }

        [HttpPost("api/motivos/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarMotivo(int id)
        {
            await _svc.EliminarMotivoAsync(id);
            return Json(new { ok = true });
        }

        #endregion

        #region Plantillas de actividad

        [HttpGet("api/plantillas-actividad")]
        public async Task<IActionResult> ListarPlantillas([FromQuery] bool soloActivas = true)
        {
            var data = await _svc.ListarPlantillasActividadAsync(soloActivas);
            return Json(new { ok = true, rows = data });
        }

        [HttpPost("api/plantillas-actividad/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarPlantilla([FromBody] PlantillaActividadDto p)
        {
            if (string.IsNullOrWhiteSpace(p.Nombre))
                return BadRequest(new { ok = false, error = "El nombre es requerido" });
            // DiasOffset is inclusive from 0 to 365, so 0 is allowed.
            if (p.DiasOffset < 0 || p.DiasOffset > 365)
                return BadRequest(new { ok = false, error = "Los días de vencimiento deben estar entre 0 y 365" });
            // Duration is optional. When given it must fall from 5 to 1440 minutes, which is up to
            // 24 × 60, one full day.
            if (p.DuracionMinutos.HasValue && (p.DuracionMinutos.Value < 5 || p.DuracionMinutos.Value > 1440))
                return BadRequest(new { ok = false, error = "La duración por defecto debe estar entre 5 y 1440 minutos." });

            var id = await _svc.GuardarPlantillaActividadAsync(p);
            return Json(new { ok = true, idPlantilla = id });
        }

        [HttpPost("api/plantillas-actividad/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarPlantilla(int id)
        {
            await _svc.EliminarPlantillaActividadAsync(id);
            return Json(new { ok = true });
        }

        #endregion

        #region Soporte (Tipos de póliza y Reglas SLA) — misma página

        [HttpGet("api/tipos-poliza")]
        public async Task<IActionResult> ListarTiposPoliza([FromQuery] bool soloActivos = true)
        {
            var data = await _soporte.ListarTiposPolizaAsync(soloActivos);
            return Json(new { ok = true, rows = data });
        }

        [HttpPost("api/tipos-poliza/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarTipoPoliza([FromBody] TipoPolizaDto t)
        {
            // Whitespace-only values are rejected here, so the Trim calls below can never produce
            // an empty code or name.
            if (string.IsNullOrWhiteSpace(t.Codigo))
                return BadRequest(new { ok = false, error = "El código es requerido" });
            if (string.IsNullOrWhiteSpace(t.Nombre))
                return BadRequest(new { ok = false, error = "El nombre es requerido" });

            // Unlike stages, an invalid or missing color is replaced with a default, so a contract
            // type is always saved with a color.
            t.Color = ColorSeguro(t.Color) ?? "#6c757d";
            t.Codigo = t.Codigo.Trim();
            t.Nombre = t.Nombre.Trim();

            // GetValueOrDefault turns null into 0, so a missing value passes and only explicit
            // negatives are rejected.
            if (t.HorasIncluidas.GetValueOrDefault() < 0 ||
                t.TarifaMensual.GetValueOrDefault() < 0 ||
                t.TarifaHoraExtra.GetValueOrDefault() < 0 ||
                t.SlaHorasRespuesta.GetValueOrDefault() < 0)
                return BadRequest(new { ok = false, error = "Los horarios, tarifas y SLA no pueden ser negativos" });
            // VigenciaMeses must be from 1 to 600 inclusive; 0 is rejected.
            if (t.VigenciaMeses <= 0 || t.VigenciaMeses > 600)
                return BadRequest(new { ok = false, error = "La vigencia debe ser entre 1 y 600 meses" });

            try
            {
                // The trimmed code and name from above are what reach the service.
                var id = await _soporte.GuardarTipoPolizaAsync(t);
                return Json(new { ok = true, idPlan = id });
            }
            catch (SqlException ex) when (ex.Number == 2627 || ex.Number == 2601)
            {
                // 2627 and 2601 are SQL Server's duplicate-key errors for a unique constraint and
                // a unique index. They become a readable message that quotes the trimmed code; any
                // other SqlException propagates.
                return BadRequest(new { ok = false, error = $"El código {t.Codigo} ya existe" });
            }
        }

        [HttpPost("api/tipos-poliza/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarTipoPoliza(int id)
        {
            // No catch here: a failure from the service propagates unchanged.
            await _soporte.EliminarTipoPolizaAsync(id);
            return Json(new { ok = true });
        }

        [HttpGet("api/productos-licencias")]
        public async Task<IActionResult> ListarProductosLicencias()
        {
            var data = await _soporte.ListarProductosLicenciaAsync();
            return Json(new { ok = true, rows = data });
        }

        // Catálogo de productos a los que se les asigna licencia
        [HttpGet("api/catalogo-licencias")]
        public async Task<IActionResult> ListarCatalogoLicencias([FromQuery] bool soloActivos = false)
        {
            // soloActivos defaults to false here, unlike the stage list, so inactive products show
            // unless the caller filters them out.
            var data = await _soporte.ListarCatalogoLicenciasAsync(soloActivos);
            return Json(new { ok = true, rows = data });
        }

        [HttpPost("api/catalogo-licencias/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarCatalogoLicencia([FromBody] LicenciaCatalogoDto p)
        {
            if (string.IsNullOrWhiteSpace(p.Codigo))
                return BadRequest(new { ok = false, error = "El código es requerido" });
            if (string.IsNullOrWhiteSpace(p.Nombre))
                return BadRequest(new { ok = false, error = "El nombre es requerido" });

            // Both fields were checked for whitespace above, so trimming leaves non-empty values.
            p.Codigo = p.Codigo.Trim();
            p.Nombre = p.Nombre.Trim();
            // Out-of-range counts are corrected rather than rejected. VigenciaMeses 0 becomes 12,
            // and UsuariosDefault -3 becomes 1.
            if (p.VigenciaMeses <= 0) p.VigenciaMeses = 12;
            if (p.UsuariosDefault <= 0) p.UsuariosDefault = 1;
            // A negative cost is rejected rather than corrected. The defaults set above have no
            // effect in that case because nothing is saved.
            if (p.CostoMensualDefault < 0)
                return BadRequest(new { ok = false, error = "El costo no puede ser negativo" });

            // Same fallback as contract types: an invalid color becomes the default value.
            p.Color = ColorSeguro(p.Color) ?? "#6c757d";

            try
            {
                var id = await _soporte.GuardarCatalogoLicenciaAsync(p);
                return Json(new { ok = true, idProducto = id });
            }
            catch (SqlException ex) when (ex.Number == 2627 || ex.Number == 2601)
            {
                // Duplicate product codes are reported with the trimmed code. Other SQL errors
                // propagate.
                return BadRequest(new { ok = false, error = $"El código de producto {p.Codigo} ya existe" });
            }
        }

        [HttpPost("api/catalogo-licencias/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarCatalogoLicencia(int id)
        {
            await _soporte.EliminarCatalogoLicenciaAsync(id);
            return Json(new { ok = true });
        }

        // Reglas de aprobación CRM
        [HttpGet("api/reglas-aprobacion")]
        public async Task<IActionResult> ListarReglasAprobacion([FromQuery] bool soloActivas = false)
        {
            // With the default false, both active and inactive approval rules are returned.
            var data = await _svc.ListarReglasAprobacionAsync(soloActivas);
            return Json(new { ok = true, rows = data });
        }

        [HttpPost("api/reglas-aprobacion/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarReglaAprobacion([FromBody] AprobacionReglaDto r)
        {
            if (string.IsNullOrWhiteSpace(r.Nombre))
                return BadRequest(new { ok = false, error = "El nombre es requerido" });
            if (string.IsNullOrWhiteSpace(r.AprobadorUsuario))
                return BadRequest(new { ok = false, error = "El aprobador (usuario SID) es requerido" });
            // At least one criterion is required; a rule with all three values null is rejected.
            // Any single one, such as only DescuentoMin, is enough.
            if (r.MontoMin == null && r.MontoMax == null && r.DescuentoMin == null)
                return BadRequest(new { ok = false, error = "Debe definir al menos un criterio (monto mínimo, monto máximo o descuento mínimo)" });

            // Both values are trimmed before the directory lookup, so padding does not affect the
            // SID match.
            r.Nombre = r.Nombre.Trim();
            r.AprobadorUsuario = r.AprobadorUsuario.Trim();

            // Validación de permisos del aprobador: se exige que el SID informado sea un
            // gerente/dueño activo del directorio de usuarios. Si no se puede verificar
            // (contexto sin DbContext), se delega la resolución al servicio/SP.
            if (HttpContext.RequestServices.GetService(typeof(ICrmDbContext)) is ICrmDbContext dbCtx)
            {
                // The using declaration keeps the connection open until the action returns, so it
                // is disposed whichever path exits.
                using var dbConn = dbCtx.OpenEcpConnection();
                // A null result means the SID is not an active manager or owner. Otherwise the
                // returned value replaces the submitted SID, so the directory's value is what gets
                // stored.
                var esGerente = await UsuariosCrmDatos.ObtenerRolPorSidSiGerenciaAsync(dbConn, r.AprobadorUsuario, UsuariosCrmDatos.RolesGerencia);
                if (esGerente == null)
                    return BadRequest(new { ok = false, error = $"El SID [{r.AprobadorUsuario}] no pertenece a un gerente o dueño activo." });
                r.AprobadorUsuario = esGerente;
            }

            // && binds tighter than ||, so this reads as "MontoMin given and negative, or MontoMax
            // given and negative".
            if (r.MontoMin.HasValue && r.MontoMin.Value < 0 || r.MontoMax.HasValue && r.MontoMax.Value < 0)
                return BadRequest(new { ok = false, error = "Los montos no pueden ser negativos" });
            // The check runs only when both amounts are given. For example, 5000 and 1000 is
            // rejected, while equal values are allowed.
            if (r.MontoMin.HasValue && r.MontoMax.HasValue && r.MontoMin.Value > r.MontoMax.Value)
                return BadRequest(new { ok = false, error = "El monto mínimo no puede ser mayor al monto máximo" });
            // DescuentoMin is inclusive from 0 to 100.
            if (r.DescuentoMin.HasValue && (r.DescuentoMin.Value < 0 || r.DescuentoMin.Value > 100))
                return BadRequest(new { ok = false, error = "El descuento debe estar entre 0 y 100" });

            var id = await _svc.GuardarReglaAprobacionAsync(r);
            return Json(new { ok = true, idRegla = id });
        }

        [HttpPost("api/reglas-aprobacion/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarReglaAprobacion(int id)
        {
            await _svc.EliminarReglaAprobacionAsync(id);
            return Json(new { ok = true });
        }

        // Reglas SLA Soporte
        [HttpGet("api/reglas-sla")]
        public async Task<IActionResult> ListarReglasSla([FromQuery] bool soloActivas = false)
        {
            // With the default false, both active and inactive SLA rules are returned.
            var data = await _soporte.ListarReglasSlaAsync(soloActivas);
            return Json(new { ok = true, rows = data });
        }

        [HttpPost("api/reglas-sla/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarReglaSla([FromBody] SlaReglaDto r)
        {
            if (string.IsNullOrWhiteSpace(r.Nombre))
                return BadRequest(new { ok = false, error = "El nombre es requerido" });

            // Null becomes empty and then fails the check below. Case and padding are forgiven, so
            // " empresa " is stored as "EMPRESA".
            r.Alcance = (r.Alcance ?? "").Trim().ToUpperInvariant();
            if (r.Alcance != "GLOBAL" && r.Alcance != "EMPRESA" && r.Alcance != "NIVEL")
                return BadRequest(new { ok = false, error = "Alcance inválido" });

            r.Prioridad = (r.Prioridad ?? "").Trim().ToUpperInvariant();
            // Prioridad is normalized the same way as Alcance and written back in uppercase.
            // Anything outside the four listed values is rejected.
            if (Array.IndexOf(new[] { "URGENTE", "ALTA", "NORMAL", "BAJA" }, r.Prioridad) < 0)
                return BadRequest(new { ok = false, error = "Prioridad inválida" });

            // Both times must be strictly positive; 0 in either one rejects the rule.
            if (r.MinutosRespuesta <= 0 || r.MinutosResolucion <= 0)
                return BadRequest(new { ok = false, error = "Los minutos de respuesta y resolución deben ser mayores a cero" });

            // An EMPRESA rule needs a positive company id, so both null and 0 are rejected.
            if (r.Alcance == "EMPRESA" && (r.IdEmpresa == null || r.IdEmpresa <= 0))
                return BadRequest(new { ok = false, error = "Debe seleccionar una empresa para el alcance EMPRESA" });
            // A NIVEL rule needs a non-blank support level.
            if (r.Alcance == "NIVEL" && string.IsNullOrWhiteSpace(r.NivelSoporte))
                return BadRequest(new { ok = false, error = "Debe especificar el nivel de soporte" });

            // Normalizar campos fuera de alcance
            if (r.Alcance != "EMPRESA") r.IdEmpresa = null;
            // Clearing the fields that don't belong to the chosen scope means a GLOBAL rule never
            // keeps a leftover company or level from an earlier edit.
            if (r.Alcance != "NIVEL") r.NivelSoporte = null;

            r.Nombre = r.Nombre.Trim();

            var id = await _soporte.GuardarReglaSlaAsync(r);
            return Json(new { ok = true, idRegla = id });
        }

        [HttpPost("api/reglas-sla/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EliminarReglaSla(int id)
        {
            await _soporte.EliminarReglaSlaAsync(id);
            return Json(new { ok = true });
        }

        #endregion

        #region Plantillas de correo (de todo el sistema) — misma página

        [HttpGet("api/plantillas-correo")]
        public async Task<IActionResult> ListarPlantillasCorreo([FromServices] IPlantillaCorreoService svc)
        {
            // The template service is resolved per request, not held by the controller.
            var data = await svc.ListarAdminAsync(null);
            return Json(new { ok = true, rows = data });
        }

        // Solo los roles administrativos pueden guardar plantillas.
        [HttpPost("api/plantillas-correo/guardar")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarPlantillaCorreo([FromBody] PlantillaCorreoGuardarDto dto,
            [FromServices] IPlantillaCorreoService svc)
        {
            // All checks for templates happen inside the service; its (ok, error) result maps
            // straight to either 400 or success.
            var (ok, error) = await svc.GuardarAdminAsync(dto);
            if (!ok) return BadRequest(new { ok = false, error });
            return Json(new { ok = true });
        }

        [HttpPost("api/plantillas-correo/preview")]
        [ValidateAntiForgeryToken]
        public IActionResult PreviewPlantillaCorreo([FromBody] PlantillaCorreoGuardarDto dto,
            [FromServices] IPlantillaCorreoService svc)
        {
            // Preview runs synchronously and saves nothing; it only returns the rendered subject
            // and HTML. Because it is a POST, it still needs the manage permission from
            // OnActionExecuting.
            var (ok, error, asunto, cuerpo) = svc.Preview(dto.Evento, dto.Asunto, dto.CuerpoHtml);
            if (!ok) return BadRequest(new { ok = false, error });
            return Json(new { ok = true, asunto, html = cuerpo });
        }

        #endregion

        // Resetea los datos del CRM dentro de una transacción; requiere confirmación escrita.
        [HttpPost("api/reset-crm")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ResetCrm([FromBody] ResetCrmReq? req, [FromServices] ICrmDbContext db)
        {
            // Only the "Admin" role passes here. The other administrative role names accepted for
            // e-mail templates do not qualify.
            if (!User.IsInRole("Admin"))
                return StatusCode(403, new { ok = false, error = "Solo el administrador puede resetear el CRM." });

            // A missing body or a missing field fails the check. The match is case-sensitive after
            // trimming, so " RESET " passes and "reset" fails.
            if (!string.Equals(req?.Confirmacion?.Trim(), "RESET", StringComparison.Ordinal))
                return BadRequest(new { ok = false, error = "Confirma escribiendo RESET exactamente." });

            // Both the connection and the transaction are handed to the reset routine, so all of
            // its deletions commit or roll back as one unit.
            using var conn = db.OpenConnection();
            using var trans = conn.BeginTransaction();
            try
            {
                await EcpTransaccionesResetDatos.ResetCrmAsync(conn, trans);
                // The commit happens only after the whole reset has finished without throwing.
                trans.Commit();
                return Json(new { ok = true, mensaje = "Datos del CRM eliminados correctamente.", modoGlobal = true });
            }
            catch
            {
                // The rollback undoes any partial deletion. The rethrow keeps the original error
                // visible to the caller instead of reporting success.
                trans.Rollback();
                throw;
            }
        }

        /// <summary>
        /// Request body for ResetCrm, which holds only the typed confirmation word.
        /// </summary>
        public class ResetCrmReq
        {
            public string? Confirmacion { get; set; }
        }
    }
}
