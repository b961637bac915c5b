/*
 * Serves JSON endpoints for a ticket's lifecycle: CSAT survey invitations, closing after a survey,
 * deleting, changing state, and reading classification, related data and operational KPIs.
 * CsatPlantilla and CerrarConCsat load the ticket detail through _repo and answer 404 when it is
 * null. Survey work goes through _csat or an injected ICsatTriggerService. When an invitation id
 * above zero comes back, the ticket can be moved to Cerrado by a second CambiarEstadoAsync call,
 * and a failure in that call is swallowed. Each action wraps its work in a try block, so an
 * unexpected exception becomes a 500 with ok false.
 */
using System;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    public partial class HelpDeskController : Controller
    {
        [HttpGet("Csat/Plantilla")]
        public async Task<IActionResult> CsatPlantilla(int id)
        {
            try
            {
                var det = await _repo.GetDetalleAsync(id);
                if (det == null) return NotFound(new { ok = false });

                // The invitation is generated for the prospect's email, and the returned hash is
                // sent back both as the token and inside the link.
                var hash = await _csat.GenerarInvitacionAsync(id, det.Ticket.ProspectoEmail);
                // Url.Action returns null when no route to CsatController.Responder matches. In
                // that case the fallback path carries the hash in the h query parameter.
                var url = Url.Action(
                    nameof(EnlaceComercialPro.Modulos.Soporte.Controllers.CsatController.Responder),
                    "Csat", new { token = hash })
                    ?? $"/CuentaNova/Encuesta?h={hash}";

                return Ok(new { ok = true, token = hash, url });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "INTERNAL_ERROR" });
            }
        }

        [HttpPost("{id:int}/cerrar-csat")]
        public async Task<IActionResult> CerrarConCsat(
            int id,
            [FromServices] ICsatTriggerService csatTrigger)
        {
            try
            {
                var det = await _repo.GetDetalleAsync(id);
                if (det == null) return NotFound(new { ok = false });

                // The address is ContactoCorreo, or ProspectoEmail when that is blank, or an empty
                // string when neither exists. It only appears in the response, because the trigger
                // below receives just the ticket id.
                var emailDest = det.Ticket?.ContactoCorreo ?? "";
                if (string.IsNullOrWhiteSpace(emailDest))
                    emailDest = det.Ticket?.ProspectoEmail ?? "";

                long csatId = 0;
                // The true argument forces the send, unlike CambiarEstado, which passes forzar:
                // false.
                csatId = await csatTrigger.EnviarEncuestaAlCerrarAsync(id, true);

                // The ticket is closed only when an invitation was created and the state loaded
                // before the send was Resuelto. The check trims and ignores case, so " resuelto "
                // qualifies. A ticket in any other state is left as it was.
                if (csatId > 0 && (det.Ticket?.Estado ?? "").Trim().Equals("Resuelto", StringComparison.OrdinalIgnoreCase))
                {
                    // If the close fails, the error is ignored, so the response still reports that
                    // the survey was sent.
                    try { await _repo.CambiarEstadoAsync(id, "Cerrado", Usuario()); } catch { /* no debe fallar el cierre */ }
                }

                return Ok(new { ok = true, enviado = csatId > 0, email = emailDest });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "INTERNAL_ERROR" });
            }
        }

        [HttpDelete("{id:int}")]
        public async Task<IActionResult> Eliminar(int id)
        {
            // An unauthenticated caller gets a 400 with AUTH_REQUIRED, not a 401.
            if (!(User?.Identity?.IsAuthenticated ?? false)) return BadRequest(new { ok = false, error = "AUTH_REQUIRED" });
            try
            {
                // A false result from EliminarAsync is reported as 404 TICKET_NOT_FOUND.
                if (!await _repo.EliminarAsync(id, User.DebeCambiarPassword())) return NotFound(new { ok = false, error = "TICKET_NOT_FOUND" });
                return Ok(new { ok = true });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "INTERNAL_ERROR" });
            }
        }

        [HttpPost("{id:int}/estado")]
        public async Task<IActionResult> CambiarEstado(
            int id,
            [FromBody] CambioEstadoRequest? req,
            [FromServices] ICsatTriggerService? csatTrigger = null)
        {
            try
            {
                // A null body, or a state that is empty or only spaces, is rejected before any
                // lookup.
                if (req == null || (req.Estado ?? "").Trim() == "") return BadRequest(new { ok = false, error = "ESTADO_REQUERIDO" });

                var estadoUpper = req.Estado!.Trim().ToUpperInvariant();
                // Only the closing states CERRADO, RESUELTO and CANCELADO require an authenticated
                // user. They are compared after trimming and upper-casing, so other states can be
                // set anonymously.
                if ((estadoUpper == "CERRADO" || estadoUpper == "RESUELTO" || estadoUpper == "CANCELADO")
                    && !(User?.Identity?.IsAuthenticated ?? false))
                    return BadRequest(new { ok = false, error = "AUTH_REQUIRED" });

                // The detail is read before the change, so the email fields reflect the ticket as
                // it was. det may be null, which is why later reads use ?.
                var det = await _repo.GetDetalleAsync(id);
                // req.Estado is passed untrimmed. An ArgumentException raised here becomes a 400
                // that carries its message.
                var ok = await _repo.CambiarEstadoAsync(id, req.Estado, Usuario());

                // Auto-generar CSAT cuando el ticket pasa a "Resuelto".
                string? csatEmailDest = null;
                string? csatUrl = null;
                long csatIdInvitacion = 0;
                object? csat = null;
                // CSAT work runs only when the change succeeded, the new state is Resuelto and the
                // trigger service was resolved. Otherwise csat stays null and is serialized as
                // null.
                if (ok && estadoUpper == "RESUELTO" && csatTrigger != null)
                {
                    try
                    {
                        csatIdInvitacion = await csatTrigger.EnviarEncuestaAlCerrarAsync(id, forzar: false);
                    }
                    catch
                    {
                        // Tolerante: si el trigger falla, aún respondemos el cambio de estado exitoso.
                        csatIdInvitacion = 0;
                    }

                    // Cerrar el ticket automáticamente tras el CSAT para mantener trazabilidad consistente.
                    // (Si la encuesta no se envía, respetamos el "Resuelto" manual de operaciones.)
                    if (csatIdInvitacion > 0)
                    {
                        // An empty catch keeps a failed automatic close from turning the
                        // successful state change into an error.
                        try { await _repo.CambiarEstadoAsync(id, "Cerrado", Usuario()); } catch { }
                    }

                    var emailDest = det?.Ticket?.ContactoCorreo ?? "";
                    if (string.IsNullOrWhiteSpace(emailDest))
                        emailDest = det?.Ticket?.ProspectoEmail ?? "";
                    csatEmailDest = emailDest;

                    try
                    {
                        // The link is built from the current request's scheme and host plus the
                        // invitation's HashUnico. A missing invitation or a failed lookup leaves
                        // link null.
                        var inv = await _csat.ObtenerPorTicketAsync(id);
                        if (inv != null)
                            csatUrl = $"{Request.Scheme}://{Request.Host}/CuentaNova/Encuesta?h={inv.HashUnico}";
                    }
                    catch { }

                    csat = new
                    {
                        tieneCorreo = !string.IsNullOrWhiteSpace(csatEmailDest),
                        email       = csatEmailDest,
                        enviado     = csatIdInvitacion > 0,
                        link        = csatUrl,
                    };
                }

                // ok reports only the requested state change, not the automatic close to Cerrado.
                return Ok(new
                {
                    ok,
                    csat
                });
            }
            catch (ArgumentException ex)
            {
                return BadRequest(new { ok = false, error = ex.Message });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "INTERNAL_ERROR" });
            }
        }

        // ---------- Clasificación automática ----------

        [HttpGet("{id}/clasificacion")]
        public async Task<IActionResult> GetClasificacion(int id)
        {
            try
            {
                var cl = await _cat.GetClasificacionAsync(id);
                return Ok(new { ok = true, clasificacion = cl });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "INTERNAL_ERROR" });
            }
        }

        [HttpGet("{id}/relacionados")]
        public async Task<IActionResult> Relacionados(int id)
        {
            try
            {
                using var conn = _crmDb.OpenConnection();
                // The helper returns a tuple. A null estado means no ticket data was found and is
                // answered with 404. The using declaration disposes the connection when the method
                // ends.
                var (estado, maxMsg, nMsg) = await HelpDeskController.CargarClienteAsync(conn, id);
                if (estado == null) return NotFound(new { ok = false });
                return Ok(new
                {
                    ok = true,
                    estado,
                    maxMsg,
                    nMsg,
                });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false });
            }
        }

        // ---------- KPIs operativos ----------

        [HttpGet("Kpis")]
        public async Task<IActionResult> KpisOperativos([FromQuery] int dias = 30)
        {
            try
            {
                // dias defaults to 30 and is passed on unchecked, with null as the second
                // argument.
                var kpis = await _extras.KpisOperativosAsync(dias, null);
                return Ok(new { ok = true, kpis });
            }
            catch (Exception)
            {
                return StatusCode(500, new { ok = false, error = "INTERNAL_ERROR" });
            }
        }
    }
}
