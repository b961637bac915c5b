/*
 * HTTP endpoints for the ticket classification, tag list, closure request and work timer features,
 * each handing its work to the `_cat`, `_repo` or `_tiempo` collaborators and taking the acting
 * user from `Usuario()` or `IdUsuario()`. Every action returns a JSON object with an `ok` flag.
 * Any unexpected exception becomes a 500 carrying only a fixed message. Closure is a two-step
 * request-then-approve flow in the repository; this controller either runs both steps at once or
 * runs only the first and notifies managers.
 */
using System;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Datos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Ia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    public partial class HelpDeskController : Controller
    {
        [HttpPost("api/{id:int}/clasificacion")]
        [Authorize(Policy = EnlaceComercialPro.Modulos.Soporte.Constants.Policies.Crm.HelpDeskWrite)]
        public async Task<IActionResult> GuardarClasificacion(int id, [FromBody] GuardarClasificacionRequest req)
        {
            // A missing or unparsable JSON body binds to null and is rejected with 400 before the
            // service is called.
            if (req == null) return BadRequest(new { ok = false, error = "Cuerpo inválido." });
            try
            {
                await _cat.GuardarClasificacionAsync(id, req);
                return Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        [HttpPost("api/{id:int}/cierre/solicitar")]
        public async Task<IActionResult> SolicitarCierre(int id, [FromBody] SolicitudCierreRequest req, [FromServices] ICrmDbContext db, [FromServices] INotificacionesService notif)
        {
            if (req == null) return BadRequest(new { ok = false, error = "Cuerpo inválido." });
            // A null type defaults to the normal closure type, and input is trimmed and
            // upper-cased before comparison. Any value that matches neither known type silently
            // falls back to normal rather than being rejected.
            var tipo = (req.Tipo ?? Helpers.HelpdeskConstants.TipoCierreNormal).Trim().ToUpperInvariant();
            if (tipo != Helpers.HelpdeskConstants.TipoCierreNormal && tipo != Helpers.HelpdeskConstants.TipoCierreAduana)
                tipo = Helpers.HelpdeskConstants.TipoCierreNormal;

            // Whitespace-only text counts as empty after the trim, so it fails the length check.
            // The error wording depends on the closure type chosen above.
            var justificacion = (req.Justificacion ?? "").Trim();
            if (justificacion.Length < 1)
                return BadRequest(new { ok = false, error = tipo == Helpers.HelpdeskConstants.TipoCierreAduana ? "Indica la justificación del cierre por aduana." : "Incluye una justificación." });

            try
            {
                // Support staff request and approve in one call as the same user. If the request
                // step fails, approval is never attempted. If approval fails, a 400 is returned
                // without undoing the request step.
                if (User.IsInRole(Helpers.HelpdeskConstants.RoleSoporte))
                {
                    if (!await _repo.SolicitarCierreAsync(id, tipo, justificacion, Usuario()))
                        return BadRequest(new { ok = false, error = "No se pudo solicitar el cierre." });
                    // The closure type reported to the client comes from the approval result, not
                    // from the local `tipo`.
                    var (ok2, tipoCierre, _) = await _repo.AprobarCierreAsync(id, Usuario());
                    if (!ok2) return BadRequest(new { ok = false, error = "No se pudo aprobar." });
                    return Ok(new { ok = true, cerrado = true, tipo = tipoCierre });
                }

                // Callers outside the support role only record the request; closure then waits for
                // a manager's approval.
                if (!await _repo.SolicitarCierreAsync(id, tipo, justificacion, Usuario()))
                    return BadRequest(new { ok = false, error = "No se pudo solicitar el cierre." });

                // Notification failures, such as a failed connection or manager query, are
                // swallowed so they cannot change the response once the request is stored.
                try
                {
                    using var c = db.OpenEcpConnection();
                    var gerentes = await UsuariosCrmDatos.ActivosConRolAsync(c, UsuariosCrmDatos.RolesGerencia);
                    var lead = tipo == Helpers.HelpdeskConstants.TipoCierreAduana ? "cierre por aduana" : "cierre";
                    foreach (var g in gerentes)
                    {
                        // A manager who makes the request is not notified of it; the comparison
                        // ignores case. `EnviarAsync` is not awaited, so the response does not
                        // wait for sends and their failures are not seen here.
                        if (!string.Equals(g, Usuario(), StringComparison.OrdinalIgnoreCase))
                            _ = notif.EnviarAsync(
                                g,
                                "Solicitud de cierre",
                                $"[Helpdesk] Solicitud de {lead} · Ticket #{id}",
                                $"{Usuario()} solicita <strong>{lead}</strong>. <strong>Justificación:</strong> {System.Net.WebUtility.HtmlEncode(justificacion)}",
                                $"Aprueba el cierre del ticket #{id}",
                                "ticket", "ticket", id);
                    }
                }
                catch { }

                // `pendiente` tells the client the ticket is still open and awaiting approval.
                return Ok(new { ok = true, pendiente = true });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        [HttpGet("api/tags")]
    public async Task<IActionResult> Tags()
    {
        try
        {
            var tags = await _cat.ListarTagsAsync();
            return Ok(new { ok = true, tags });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { ok = false, error = "Error interno." });
        }
    }

        [HttpPost("api/{id:int}/cronometro/iniciar")]
        public async Task<IActionResult> IniciarCronometro(int id, [FromBody] IniciarCronometroRequest req)
        {
            try
            {
                // A null body is accepted. The timer type then defaults to "MANUAL" and the
                // description is null.
                var logId = await _tiempo.IniciarAsync(id, IdUsuario(), req?.Tipo ?? "MANUAL", req?.Descripcion);
                // Once the timer has started, a ticket in NUEVO or ESPERA moves to EN_PROGRESO.
                // Any failure here is swallowed so it cannot fail a timer that already started.
                try
                {
                    var tk = await _repo.GetDetalleAsync(id);
                    // Null-safe reads give an empty status for a missing ticket, so no status
                    // change happens.
                    var est = (tk?.Ticket?.Estado ?? "").Trim().ToUpperInvariant();
                    if (est == "NUEVO" || est == "ESPERA")
                        await _repo.CambiarEstadoAsync(id, "EN_PROGRESO", Usuario());
                } catch { }
                return Ok(new { ok = true, idLog = logId });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        [HttpPost("api/{id:int}/cronometro/detener")]
        public async Task<IActionResult> DetenerCronometro(int id)
        {
            try
            {
                var cerrado = await _tiempo.DetenerAsync(id, IdUsuario(), Usuario());
                // A false result from `DetenerAsync` still returns HTTP 200, with `ok` set to
                // false rather than an error status.
                return Ok(new { ok = cerrado });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        [HttpGet("api/{id:int}/cronometro")]
        public async Task<IActionResult> ListarCronometro(int id)
        {
            try
            {
                // Returns the ticket's timer entries together with the `total` computed by the
                // time service.
                var (logs, total) = await _tiempo.ListarPorTicketAsync(id);
                return Ok(new { ok = true, logs, total });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }
    }
}
