/*
 * Serves the employee-record endpoints to the mobile app by creating the existing web controllers
 * for each request and calling their actions, so validation and persistence stay in one place.
 * Most JSON results pass through Json, which reshapes them into an envelope with an ok flag and,
 * on errors, a mensaje. File and PDF endpoints skip Json and return the web controller's result as
 * produced. Termination and IMSS registration are assembled here: the record is saved first, then
 * a movement is captured through CapturarMovImssAsync, which saves a draft and saves it again as
 * confirmed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using SynoBex.Modulos.Personal.Modelos;
using SynoBex.Modulos.Personal.Servicios;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace SynoBex.Modulos.Personal.Controllers;

using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using SynoBex.Modulos.Personal.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.DependencyInjection;
using System.Security.Claims;
using System.Text.Json;
using System.Threading.Tasks;

/// <summary>
/// API móvil del módulo de Personal / Recursos Humanos. No duplica lógica: enruta cada
/// acción a los controladores existentes del panel web (ExpedientesPersonal,
/// MovimientosImss, ExpedientesRecibosNomina, ExpedientesFormatos) vía <see cref="Portal{T}"/>,
/// reusando el mismo contexto de la petición. Así la app móvil se alinea al expediente de
/// empleado de la web.
/// </summary>
[ApiController]
[Route("api/movil/v1/personal")]
[Authorize(AuthenticationSchemes = "MovilToken", Policy = "Interno")]
[IgnoreAntiforgeryToken]
[RequiresPermission(new[] { "Nomina", "Empleados.Expedientes" }, RolesAdicionales = "Staff")]
[ModuloActivo("MOD_EMPLEADOS", "MOD_RRHH_GRP")]
[RequierePersonal]
public class MovilPersonalController : ControllerBase
{
    // Supplies the dashboard and the record lookups used by the termination and IMSS flows; every
    // other action goes through Portal.
    private readonly MovilPersonalServicio _svc;
    // Read only by LeerDocumento, to decide whether image reading may use the AI provider.
    private readonly IConfiguration _config;
    private readonly ILogger<MovilPersonalController> _log;

    public MovilPersonalController(MovilPersonalServicio svc, IConfiguration config, ILogger<MovilPersonalController> log)
    {
        _svc = svc; _config = config; _log = log;
    }

    // Builds a web controller with dependencies from the current request's service provider and
    // gives it this controller's ControllerContext, so it sees the same HttpContext, user and
    // route data. Each call creates a new instance, so no controller state carries over between
    // calls, including the two saves in CapturarMovImssAsync.
    private T Portal<T>() where T : ControllerBase
    {
        var c = ActivatorUtilities.CreateInstance<T>(HttpContext.RequestServices);
        c.ControllerContext = ControllerContext;
        return c;
    }

    // Results that are not ObjectResult, such as file results, return unchanged, and a missing
    // status code counts as 200. When lista is set, the value is nested under that key, so Lista
    // yields {ok:true, expedientes:[...]}.
    private async Task<IActionResult> Json(Task<IActionResult> t, string? lista = null)
    {
        var r = await t;
        if (r is not ObjectResult o) return r;
        var code = o.StatusCode ?? StatusCodes.Status200OK;
        if (code >= 200 && code < 300)
        {
            if (lista != null) return Ok(new Dictionary<string, object?> { ["ok"] = true, [lista] = o.Value });
            // An object payload without its own ok has its properties copied and ok added, which
            // is false only when confirmado is literally false. For example, {id:7,
            // confirmado:false} becomes {id:7, confirmado:false, ok:false}, still with status 200.
            // Arrays, scalars and objects that already carry ok pass through untouched.
            var el = JsonSerializer.SerializeToElement(o.Value);
            if (el.ValueKind == JsonValueKind.Object && !el.TryGetProperty("ok", out _))
            {
                var d = new Dictionary<string, object?>();
                foreach (var p in el.EnumerateObject()) d[p.Name] = p.Value;
                d["ok"] = !(el.TryGetProperty("confirmado", out var s) && s.ValueKind == JsonValueKind.False);
                return Ok(d);
            }
            return r;
        }
        // A non-2xx result keeps its status code, but only Message and idExistente are carried
        // over. The rest of the error payload is dropped, and a generic text replaces a missing
        // Message.
        var m = o.Value.JsonString("Message");
        var idExistente = o.Value.JsonInt("idExistente");
        return StatusCode(code, new { ok = false, mensaje = m ?? "No fue posible completar la solicitud.", idExistente });
    }

    // ---------------- Tablero ----------------

    /// <summary>Tablero consolidado del módulo: empleados activos, bajas y avisos.</summary>
    [HttpGet("tablero")]
    public async Task<IActionResult> Tablero()
    {
        try
        {
            var t = await _svc.TableroAsync();
            // A null dashboard is answered with 503, which keeps it distinct from the 500 returned
            // when the service throws.
            if (t is null) return StatusCode(StatusCodes.Status503ServiceUnavailable, new { ok = false, mensaje = "No se pudo consultar el tablero." });
            return Ok(new { ok = true, activos = t.Activos, bajas = t.Bajas, avisos = t.Avisos });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MovilPersonalController.Tablero");
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, mensaje = "No fue posible completar la solicitud." });
        }
    }

    // ---------------- Expedientes ----------------

    [HttpGet("expedientes")]
    public Task<IActionResult> Lista(string? q = null, string? estatus = null)
        => Json(Portal<ExpedientesPersonalController>().Lista(q, estatus, null), "expedientes");

    // The single-record read and the save use Json without lista, so their objects gain an ok flag
    // beside their own fields.
    [HttpGet("expedientes/{id:int}")]
    public Task<IActionResult> Obtener(int id) => Json(Portal<ExpedientesPersonalController>().Obtener(id));

    [HttpPost("expedientes")]
    public Task<IActionResult> Guardar([FromBody] ExpedienteDto d)
        => Json(Portal<ExpedientesPersonalController>().Guardar(d));

    // ASP.NET Core enforces the 16 MB body limit before the action runs; the file is handed to the
    // web controller's SubirDocumento with no further checks here.
    [HttpPost("expedientes/{id:int}/documentos")]
    [RequestSizeLimit(16 * 1024 * 1024)]
    [EnableRateLimiting("UploadPolicy")]
    public Task<IActionResult> SubirDocumento(int id, IFormFile archivo, [FromForm] string? tipo, [FromForm] string? descripcion)
        => Json(Portal<ExpedientesPersonalController>().SubirDocumento(id, archivo, tipo, descripcion));

    // Skips Json, so the document result reaches the client exactly as the web controller builds
    // it.
    [HttpGet("documentos/{docId:int}")]
    public Task<IActionResult> VerDocumento(int docId) => Portal<ExpedientesPersonalController>().VerDocumento(docId, false);

    // ---------------- Recibos de nómina ----------------

    [HttpGet("expedientes/{id:int}/recibos")]
    public Task<IActionResult> Recibos(int id) => Json(Portal<ExpedientesRecibosNominaController>().Recibos(id));

    // Like VerDocumento, this skips Json so the PDF result passes straight through.
    [HttpGet("recibos/{reciboId:int}/pdf")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public Task<IActionResult> ReciboPdf(int reciboId) => Portal<ExpedientesReciboPdfController>().Pdf(reciboId, true);

    // ---------------- IMSS ----------------

    [HttpGet("expedientes/{id:int}/imss")]
    public Task<IActionResult> Imss(int id) => Json(Portal<ExpedientesMovimientosImssController>().Movimientos(id));

    // The constancia result is also returned unwrapped.
    [HttpGet("expedientes/{id:int}/imss/constancia/{loteId:int}")]
    public Task<IActionResult> Constancia(int id, int loteId) => Portal<ExpedientesMovimientosImssController>().Constancia(id, loteId);

    // ---------------- Formatos internos ----------------

    [HttpGet("expedientes/{id:int}/formato/{tipo}")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public Task<IActionResult> Formato(int id, string tipo, [FromQuery] ContratoLaboralOpciones? contrato)
        => Portal<ExpedientesFormatosController>().Formato(id, tipo, contrato, true);

    // Unlike Formato above, the contract save is wrapped by Json, so the client receives the ok
    // envelope.
    [HttpPost("expedientes/{id:int}/contrato/guardar")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public Task<IActionResult> GuardarContrato(int id, [FromBody] ContratoLaboralOpciones contrato)
        => Json(Portal<ExpedientesFormatosController>().GuardarContratoInterno(id, contrato));

    // ---------------- Bajas y altas (flujos guiados) ----------------

    [HttpPost("expedientes/{id:int}/baja")]
    public async Task<IActionResult> Baja(int id, [FromBody] MovilBajaReq r)
    {
        // Fecha is the only required field, and r.Fecha!.Value below depends on this check having
        // passed.
        var errors = MovilValidationService.ValidarRequerido(r, nameof(r.Fecha));
        if (errors != null) return BadRequest(new { ok = false, mensaje = errors });
        // The reason is normalized once and reused in both the appended note and the IMSS
        // movement's CausaBaja, so both record the same value.
        var motivo = MovilPersonalServicio.NormalizarMotivoBaja(r.Motivo);
        try
        {
            var emp = await _svc.ExpedienteParaBajaAsync(id);
            if (emp == null) return NotFound(new { ok = false, mensaje = "Empleado no encontrado." });
            // An employee already marked Baja gets 409, so the note and the IMSS movement are not
            // added twice.
            if (emp.Estatus == "Baja") return Conflict(new { ok = false, mensaje = "El empleado ya cuenta con su baja registrada." });

            emp.Estatus = "Baja";
            // The time of day is dropped so that only the calendar day of the termination is
            // stored.
            emp.FechaBaja = r.Fecha!.Value.Date;
            emp.Notas = EmpleadoInternoLegacyServicio.AppendCambio(emp.Notas, "Baja", motivo, r.Notas);

            // Json turns every successful save into an OkObjectResult, so any other result is an
            // error envelope; it is returned as is, and nothing is sent to IMSS.
            var s = await Json(Portal<ExpedientesPersonalController>().Guardar(emp));
            if (s is not OkObjectResult) return s;

            // Se registra el aviso de baja al IMSS cuando el empleado tiene NSS.
            string? avisoImss;
            // The termination is already saved at this point, so no IMSS outcome undoes it. A
            // missing NSS or a failed capture only changes the imss text, and the response stays
            // 200 with ok true.
            if (string.IsNullOrWhiteSpace(emp.Nss))
            {
                avisoImss = "El empleado no tiene NSS registrado; el aviso de baja al IMSS debe capturarse manualmente.";
            }
            else
            {
                // Sbc is sent as zero for the termination movement, and the date and cause come
                // from the values just saved.
                var movBaja = new MovimientosImssController.MovimientoDto
                {
                    TipoMovimiento = "Baja", Nss = emp.Nss, ApellidoPaterno = emp.ApellidoPaterno,
                    ApellidoMaterno = emp.ApellidoMaterno, Nombre = emp.Nombre, Curp = emp.Curp,
                    Sbc = 0M, FechaMovimiento = emp.FechaBaja, CausaBaja = motivo,
                    Notas = "Sugerido desde el expediente del empleado."
                };
                var (bOk, bMsg) = await CapturarMovImssAsync(movBaja);
                avisoImss = bOk ? $"Se registró el movimiento de baja en IMSS. {bMsg}" : $"No se pudo registrar el aviso de baja al IMSS: {bMsg}";
            }
            return Ok(new { ok = true, mensaje = "Baja registrada.", imss = avisoImss });
        }
        catch (Exception ex) { _log.LogError(ex, "MovilPersonalController.Baja"); return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, mensaje = "No fue posible completar la solicitud." }); }
    }

    /// <summary>Alta ante IMSS: genera el aviso de alta (movimientos) con los datos del expediente.</summary>
    [HttpPost("expedientes/{id:int}/alta-imss")]
    public async Task<IActionResult> AltaImss(int id)
    {
        try
        {
            var emp = await _svc.ExpedienteParaAltaImssAsync(id);
            if (emp == null) return NotFound(new { ok = false, mensaje = "Empleado no encontrado." });
            // A terminated employee must be rehired before an alta; 409 reports that state.
            if (emp.Estatus == "Baja") return Conflict(new { ok = false, mensaje = "El empleado está dado de baja; registre un reingreso antes del alta." });

            // All missing requirements are reported together in one 400, joined by spaces, before
            // anything reaches the IMSS controller.
            var errs = EmpleadoRequisitosImssServicio.Validar(emp);
            if (errs.Count > 0) return BadRequest(new { ok = false, mensaje = string.Join(" ", errs) });

            // Sbc takes the employee's Sdi, and null TipoTrabajador and TipoSalario fall back to 1
            // and 0.
            var mov = new MovimientosImssController.MovimientoDto
            {
                TipoMovimiento = "Alta", Nss = emp.Nss, ApellidoPaterno = emp.ApellidoPaterno,
                ApellidoMaterno = emp.ApellidoMaterno, Nombre = emp.Nombre, Curp = emp.Curp,
                Sbc = emp.Sdi, TipoTrabajador = emp.TipoTrabajador ?? 1, TipoSalario = emp.TipoSalario ?? 0,
                FechaMovimiento = emp.FechaIngreso, Umf = emp.Umf, Rfc = emp.Rfc, CodigoPostal = emp.CodigoPostal,
                Ocupacion = emp.Puesto,
                Notas = "Sugerido desde el expediente del empleado."
            };
            // Unlike Baja, a failed capture makes the whole request a 400.
            var (ok, msg) = await CapturarMovImssAsync(mov);
            return ok
                ? Ok(new { ok = true, mensaje = $"Movimiento de alta capturado para revisión. {msg}" })
                : BadRequest(new { ok = false, mensaje = $"No se pudo capturar el alta IMSS: {msg}" });
        }
        catch (Exception ex) { _log.LogError(ex, "MovilPersonalController.AltaImss"); return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, mensaje = "No fue posible completar la solicitud." }); }
    }

    /// <summary>Captura un movimiento IMSS (borrador o confirmado) reutilizando la lógica web; devuelve éxito y anotaciones/razón.</summary>
    private async Task<(bool ok, string detalle)> CapturarMovImssAsync(MovimientosImssController.MovimientoDto mov)
    {
        // The first save may return an unconfirmed draft. In that case its anotacionesImss are
        // kept, the same DTO is marked Confirmado (which changes the caller's object), and it is
        // saved again on a fresh controller.
        var r = await Portal<MovimientosImssController>().Guardar(mov);
        string anot = "";
        if (r is OkObjectResult a && !a.Value.JsonBool("confirmado"))
        {
            anot = a.Value.JsonString("anotacionesImss") ?? "";
            mov.Confirmado = true;
            r = await Portal<MovimientosImssController>().Guardar(mov);
        }
        // Success requires an OkObjectResult whose payload reports confirmado; a movement
        // confirmed on the first save returns empty annotations.
        if (r is OkObjectResult ok && ok.Value.JsonBool("confirmado")) return (true, anot);
        if (r is ObjectResult po)
        {
            // A 423 means the period is locked and gets its own guidance. Other object results
            // return their Message or a generic hint.
            if (po.StatusCode == StatusCodes.Status423Locked) return (false, "El periodo está bloqueado; desbloquéelo o use una fecha posterior.");
            var det = po.Value.JsonString("Message") ?? "Revise los datos e intente de nuevo.";
            return (false, det);
        }
        return (false, "Revise los datos e intente de nuevo.");
    }

    // ---------------- Lector asistido de documentos (IA) ----------------

    /// <summary>
    /// Recibe un documento (imagen o PDF) y devuelve los datos extraídos
    /// (<see cref="DocumentoEmpleadoTexto"/>) para prellenar un expediente; las imágenes solo se
    /// leen si el proveedor de IA está configurado.
    /// No guarda el archivo ni crea expedientes: solo retorna datos sugeridos para confirmación
    /// explícita por parte del usuario (la web/app integra el resultado vía POST /expedientes).
    /// </summary>
    [HttpPost("leer-documento")]
    [RequestSizeLimit(16 * 1024 * 1024)]
    [EnableRateLimiting("UploadPolicy")]
    public async Task<IActionResult> LeerDocumento(IFormFile? archivo)
    {
        // Empty files and files over 15 MB are rejected here; the 16 MB request limit applies to
        // the whole body, multipart overhead included.
        if (archivo == null || archivo.Length == 0) return BadRequest(new { ok = false, mensaje = "Adjunte un documento (imagen o PDF)." });
        if (archivo.Length > 15 * 1024 * 1024) return BadRequest(new { ok = false, mensaje = "El documento supera el límite de 15MB." });
        byte[] bytes;
        // The whole file is buffered so the same bytes can be sniffed and then passed to the
        // extractor or to the AI service.
        using (var ms = new MemoryStream()) { await archivo.CopyToAsync(ms); bytes = ms.ToArray(); }
        // The format is decided from the file bytes, not from the declared content type or file
        // name. Item1 is compared to "pdf", and Item2 is passed to the vision call.
        var meta = ImagenIaAYUTool.NormalizarMimeAdjunto(bytes);
        if (meta == null) return BadRequest(new { ok = false, mensaje = "Formato no admitido. Use JPG, PNG, WEBP o PDF." });
        try
        {
            // PDFs never reach the AI service: their selectable text is extracted and interpreted
            // locally. An empty interpretation becomes leido false rather than an error.
            if (string.Equals(meta.Value.Item1, "pdf", StringComparison.OrdinalIgnoreCase))
            {
                var tex = DocumentoEmpleadoLecturaServicio.ExtraerTextoPdf(bytes);
                var pv = DocumentoEmpleadoLecturaServicio.Interpretar(tex);
                if (pv.Vacio) return Ok(new { ok = true, leido = false, mensaje = "El PDF no contiene texto seleccionable o está demasiado vacío; capture los datos manualmente." });
                return Ok(new { ok = true, leido = true, datos = pv });
            }
            // Images need both the Personal:LecturaDocumentosIa flag, which is off when absent,
            // and a configured provider. Otherwise the response sets sinIa so the client can offer
            // manual entry.
            if (!_config.GetValue<bool>("Personal:LecturaDocumentosIa", false) || !EmpleadoLecturaGratedServicio.Configurado(_config))
                return Ok(new { ok = true, leido = false, sinIa = true, mensaje = "No hay proveedor de lectura configurado. Puede capturar los datos manualmente." });
            // The AI service is resolved only here, after the configuration checks pass, rather
            // than through the constructor.
            var ia = HttpContext.RequestServices.GetRequiredService<IAIService>();
            var r = await ia.GetVisionCompletionAsync("Extrae los datos del empleado que aparecen en el documento y responde únicamente con JSON.", bytes, meta.Value.Item2);
            // A diagnosed AI failure is still answered with 200 and leido false, carrying the
            // diagnostic text.
            var err = DocumentoEmpleadoLecturaServicio.DiagnosticarFalloIa(r);
            if (err != null) return Ok(new { ok = true, leido = false, mensaje = err });
            var doc = DocumentoEmpleadoLecturaServicio.Interpretar(r);
            return Ok(new { ok = true, leido = !doc.Vacio, datos = doc });
        }
        catch (Exception ex)
        {
            // Read failures are logged as warnings and answered with 200, ok true and leido false,
            // so the client falls back to manual capture instead of showing an error.
            _log.LogWarning(ex, "MovilPersonalController.LeerDocumento");
            return Ok(new { ok = true, leido = false, mensaje = "No fue posible leer el documento; capture los datos manualmente." });
        }
    }
}
