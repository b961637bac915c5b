/*
 * Serves JSON endpoints under Crm/HelpDesk on top of the ticket repository, the attachment store,
 * the agent list and the configuration services. Every action answers with an object whose ok flag
 * tells the client whether the call worked. Each request must pass the class-level read policy,
 * the ownership filter, the active-module check and the permission check before any action runs.
 * Closure approval and cancellation also check for a supervisor inside the action. Assignment
 * checks the target against the same agent list that the agentes endpoint returns.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

[Authorize(Policy = "Crm.HelpDeskRead")]
[TypeFilter(typeof(HelpDeskOwnershipFilter))]
[Route("Crm/HelpDesk")]
[ModuloActivo("MOD_CRM")]
[RequiresPermission("CrmHelpDesk.Tickets")]
public partial class HelpDeskController : Controller
{
    [HttpGet("agentes")]
    public async Task<IActionResult> Agentes()
    {
        // Unlike the other actions this one has no try/catch, so a failure from ListarAgentesAsync
        // is not turned into an ok=false body here.
        var items = await _extras.ListarAgentesAsync();
        return Json(new { ok = true, rows = items });
    }

    [HttpGet("{id:int}/adjuntos")]
    public async Task<IActionResult> Adjuntos(int id)
    {
        try
        {
            // Exceptions are swallowed and replaced by a generic 500 body, so the client never
            // sees the underlying error detail.
            var items = await _adj.ListarPorTicketAsync(id);
            return Ok(new { ok = true, rows = items });
        }
        catch { return StatusCode(500, new { ok = false, error = "No se pudieron listar los adjuntos." }); }
    }

    /// <summary>
    /// Both limits are 11 * 1024 * 1024 = 11,534,336 bytes, one for the whole request and one for
    /// the multipart body.
    /// </summary>
    [HttpPost("{id:int}/adjuntos")]
    [RequestSizeLimit(11 * 1024 * 1024)]
    [RequestFormLimits(MultipartBodyLengthLimit = 11 * 1024 * 1024)]
    public async Task<IActionResult> SubirAdjunto(int id, IFormFile archivo)
    {
        // A missing form field and a zero-byte file are both rejected before any stream is opened.
        if (archivo == null || archivo.Length == 0) return BadRequest(new { ok = false, error = "Sin archivo." });
        try
        {
            // The using declaration keeps the stream open until the action returns, after
            // GuardarAsync has finished reading it.
            using var stm = archivo.OpenReadStream();
            // A file sent without a content type is stored as application/octet-stream.
            var adjuntoId = await _adj.GuardarAsync(id, null, archivo.FileName, archivo.ContentType ?? "application/octet-stream",
                stm, Usuario());
            return Ok(new { ok = true, idAdjunto = adjuntoId });
        }
        catch { return BadRequest(new { ok = false, error = "No se pudo guardar el adjunto." }); }
    }

    [HttpPost("{id:int}/aprobar-cierre")]
    public async Task<IActionResult> AprobarCierre(int id, [FromServices] INotificacionesService notif)
    {
        // The supervisor check runs before the repository call, so a non-supervisor gets 403 and
        // nothing changes.
        if (!EsSupervisor(User)) return StatusCode(403, new { ok = false, error = "No autorizado." });
        try
        {
            var (ok, tipo, solicitante) = await _repo.AprobarCierreAsync(id, Usuario());
            if (!ok) return BadRequest(new { ok = false, error = "No se pudo aprobar el cierre." });

            // The requester is told only when one is recorded and differs, ignoring case, from the
            // approver, so approving your own request sends nothing.
            if (!string.IsNullOrWhiteSpace(solicitante) && !string.Equals(solicitante, Usuario(), StringComparison.OrdinalIgnoreCase))
            {
                // The task is discarded, so the response is sent without waiting for the
                // notification to finish.
                _ = notif.EnviarAsync(solicitante, "Cierre aprobado",
                    $"Se aprobó el cierre del ticket #{id}",
                    Usuario() + " aprobó el cierre: " + tipo + ".",
                    $"/Crm/HelpDesk?ticket={id}", "helpdesk", "ticket", id);
            }
            return Ok(new { ok = true, tipo });
        }
        catch { return StatusCode(500, new { ok = false, error = "No se pudieron listar los adjuntos." }); }
    }

    [HttpPost("{id:int}/asignar")]
    public async Task<IActionResult> Asignar(int id, [FromBody] AsignarReq req)
    {
        try
        {
            // Null, empty or whitespace input becomes null and skips the agent lookup below. Other
            // input is trimmed, so " jperez " becomes "jperez".
            var asignado = string.IsNullOrWhiteSpace(req?.AsignadoA) ? null : req.AsignadoA.Trim();
            // Input is capped at 100 characters before the lookup, so a longer name can only match
            // an agent whose name is exactly those first 100 characters.
            if (asignado != null && asignado.Length > 100) asignado = asignado.Substring(0, 100);

            if (asignado != null)
            {
                var agente = (await _extras.ListarAgentesAsync())
                    .FirstOrDefault(a => string.Equals(a.Usuario, asignado, StringComparison.OrdinalIgnoreCase));
                if (agente == null) return BadRequest(new { ok = false, error = "El agente " + asignado + " no existe." });
                // The name is replaced with the agent's stored spelling, so a request for "jperez"
                // that matches "JPerez" saves "JPerez".
                asignado = agente.Usuario;
            }

            var ok = await _repo.AsignarAsync(id, asignado, Usuario());
            return Ok(new { ok });
        }
        catch { return StatusCode(500, new { ok = false, error = "No se pudieron listar los adjuntos." }); }
    }

    [HttpGet("avisos-internos")]
    public async Task<IActionResult> AvisosInternos([FromServices] ICrmConfigService cfg)
    {
        try
        {
            // The setting reads as true when it has never been stored.
            var activo = await cfg.GetBoolAsync("HelpDesk.AvisosInternos", true);
            return Ok(new { ok = true, activo });
        }
        catch { return StatusCode(500, new { ok = false, error = "No se pudieron listar los adjuntos." }); }
    }

    [HttpPost("avisos-internos")]
    public async Task<IActionResult> GuardarAvisosInternos([FromBody] AvisosInternosReq req, [FromServices] ICrmConfigService cfg)
    {
        if (req == null) return BadRequest(new { ok = false, error = "Datos inválidos." });
        try
        {
            // The flag is saved as the text "true" or "false", together with the user who changed
            // it.
            await cfg.SetAsync("HelpDesk.AvisosInternos", req.Activo ? "true" : "false", Usuario());
            return Ok(new { ok = true });
        }
        catch { return StatusCode(500, new { ok = false, error = "No se pudieron listar los adjuntos." }); }
    }

    [HttpPost("{id:int}/cancelar")]
    public async Task<IActionResult> Cancelar(int id, [FromBody] JsonElement body)
    {
        try
        {
            // A missing motivo becomes empty and is rejected below. A motivo that is not a JSON
            // string, or a body that is not an object, throws and ends in the 500 response.
            var motivo = body.TryGetProperty("motivo", out var m) ? (m.GetString() ?? "") : "";
            if (string.IsNullOrWhiteSpace(motivo)) return BadRequest(new { ok = false, error = "Indica el motivo." });
            // The motivo is validated before the supervisor check, so a non-supervisor who sends
            // no motivo is told to give one rather than refused.
            if (!EsSupervisor(User)) return BadRequest(new { ok = false, error = "No autorizado." });

            if (!await _repo.CancelarAsync(id, motivo, Usuario()))
                return BadRequest(new { ok = false, error = "No se pudo cancelar el ticket." });
            return Ok(new { ok = true });
        }
        catch { return StatusCode(500, new { ok = false, error = "No se pudieron listar los adjuntos." }); }
    }

    [HttpGet("licencias-catalogo")]
    public async Task<IActionResult> CatalogoLicencias([FromServices] ISoporteConfiguracionService cfg)
    {
        try
        {
            // Failures from the configuration service end in the same generic 500 body as the
            // other actions.
            var items = await cfg.ListarCatalogoLicenciasAsync(true);
            return Ok(new { ok = true, rows = items });
        }
        catch { return StatusCode(500, new { ok = false, error = "No se pudieron listar los adjuntos." }); }
    }
}
