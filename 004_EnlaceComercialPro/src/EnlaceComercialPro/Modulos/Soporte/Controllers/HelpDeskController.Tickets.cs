/*
 * Serves the help desk's JSON endpoints as thin actions that check input, pass the work to the
 * _repo, _polizaLic or _cat members, and wrap the result in an object with an ok flag plus rows, a
 * total or a single poliza. Most calls also pass Usuario(), and the prospect search and the ticket
 * list pass EsAdmin() too. Input checks answer 400 before any storage call, and any exception
 * inside a try block becomes a 500 with a generic message. Two actions take extra services from
 * dependency injection: a mail service that may be absent, and a notification service used after a
 * closure is rejected.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

public partial class HelpDeskController : Controller
{


    /// <summary>Lookup de prospectos (autocompletar en alta de ticket).</summary>
    [HttpGet("ProspectosLookup")]
    public async Task<IActionResult> ProspectosLookup(string? q, int limite = 15)
    {
        try
        {
            // q and limite are passed unchanged, so a null q or any limite value reaches
            // BuscarProspectosAsync as given.
            var r = await _repo.BuscarProspectosAsync(q, limite, Usuario(), EsAdmin());
            return Ok(new { ok = true, rows = r });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

    /// <summary>Licencias de hardware que aplican al ticket por EmpresaId y GrupoLicenciaId.</summary>
    [HttpGet("Tickets/{id:int}/Licencias")]
    public async Task<IActionResult> LicenciasDelTicket(int id)
    {
        try
        {
            // Only the ticket id and Usuario() are passed, so ListarLicenciasPorTicketAsync alone
            // decides which licences match.
            var r = await _polizaLic.ListarLicenciasPorTicketAsync(id, Usuario());
            return Ok(new { ok = true, rows = r });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

    /// <summary>Licencias de hardware de un prospecto.</summary>
    [HttpPost("ProspectosLookup/{idProspecto:int}/Licencias")]
    public async Task<IActionResult> LicenciasDelProspecto(int idProspecto)
    {
        try
        {
            // Only the prospect id and Usuario() are passed, so ListarLicenciasPorProspectoAsync
            // alone decides which licences are listed.
            var r = await _polizaLic.ListarLicenciasPorProspectoAsync(idProspecto, Usuario());
            return Ok(new { ok = true, rows = r });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

    /// <summary>Listado de tickets con filtros.</summary>
    [HttpGet("Tickets")]
    public async Task<IActionResult> ListarTickets(string? estado, string? prioridad, string? asignado, string? q, int? nivel, int limite = 200, DateTime? desde = null, DateTime? hasta = null)
    {
        try
        {
            // Every filter value is copied as received, including nulls, and limite is 200 when
            // the query string leaves it out.
            var filtro = new TicketListFilter
            {
                Estado = estado,
                Prioridad = prioridad,
                AsignadoA = asignado,
                Texto = q,
                Nivel = nivel,
                Limite = limite,
                Desde = desde,
                Hasta = hasta
            };
            var r = await _repo.ListarAsync(filtro, Usuario(), EsAdmin());
            // total is the count of rows actually returned, not a count of every ticket that
            // matches the filter.
            return Ok(new { ok = true, total = r.Count, rows = r });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

    /// <summary>Agrega un mensaje al ticket y notifica por correo.</summary>
    [HttpPost("Tickets/{id:int}/Mensajes")]
    public async Task<IActionResult> AgregarMensaje(int id, [FromBody] NuevoMensajeRequest? req, [FromServices] IHelpDeskMailService? mail = null)
    {
        // A missing body, or a Cuerpo that is empty or only whitespace such as three spaces, is
        // refused with 400 before anything is stored.
        if (req == null || string.IsNullOrWhiteSpace(req.Cuerpo))
            return BadRequest(new { ok = false, error = "El mensaje no puede estar vacio." });
        try
        {
            // The mail notice is sent only after AgregarMensajeAsync reports success, and it is
            // awaited, so an exception from the mail service also ends in the 500 response.
            var ok = await _repo.AgregarMensajeAsync(id, req, Usuario(), false);
            // mail is null when no mail service is supplied; the message call still runs and ok is
            // returned without any notice.
            if (ok && mail != null)
                await mail.EnviarNotificacionNuevoMensajeAsync(id, 0);
            return Ok(new { ok });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

    /// <summary>Cambia el nivel de soporte del ticket (1 a 4).</summary>
    [HttpPost("Tickets/{id:int}/Nivel")]
    public async Task<IActionResult> CambiarNivel(int id, [FromBody] CambioNivelReq? req)
    {
        // Nivel must lie in 1..4 inclusive: 1 and 4 pass, while 0 or 5 get a 400 before the
        // repository is called.
        if (req == null || req.Nivel < 1 || req.Nivel > 4)
            return BadRequest(new { ok = false, error = "Nivel invalido." });
        try
        {
            var ok = await _repo.CambiarNivelAsync(id, req.Nivel, Usuario());
            return Ok(new { ok });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

    /// <summary>Plantillas de respuesta por categoria.</summary>
    [HttpGet("Plantillas")]
    public async Task<IActionResult> Plantillas(string? categoria)
    {
        try
        {
            // A null categoria is passed through to ListarPlantillasAsync unchanged.
            var r = await _cat.ListarPlantillasAsync(categoria);
            return Ok(new { ok = true, rows = r });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

    /// <summary>Poliza activa que aplica al ticket.</summary>
    [HttpGet("Tickets/{id:int}/Poliza")]
    public async Task<IActionResult> PolizaDelTicket(int id)
    {
        try
        {
            var poliza = await _polizaLic.ObtenerPolizaActivaPorTicketAsync(id, Usuario());
            // poliza is returned exactly as ObtenerPolizaActivaPorTicketAsync gives it, with ok
            // true whenever the call does not throw.
            return Ok(new { ok = true, poliza });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

    /// <summary>Rechaza el cierre del ticket y avisa al responsable.</summary>
    [HttpPost("Tickets/{id:int}/RechazarCierre")]
    public async Task<IActionResult> RechazarCierre(int id, [FromBody] JsonElement body, [FromServices] INotificacionesService notif)
    {
        // A missing or unauthenticated user gets 403 here, before the body is read.
        if (User?.Identity?.IsAuthenticated != true)
            return StatusCode(403, new { ok = false, error = "Sin permisos." });

        // motivo becomes an empty string when the body is not a JSON object, has no motivo
        // property, or holds JSON null.
        var motivo = body.ValueKind == JsonValueKind.Object && body.TryGetProperty("motivo", out var m)
            ? m.GetString() ?? ""
            : "";
        try
        {
            // The same call that records the rejection returns responsable, and a false ok ends
            // the action with 400 and no notice.
            var (ok, responsable) = await _repo.RechazarCierreAsync(id, motivo, Usuario());
            if (!ok)
                return BadRequest(new { ok = false, error = "No se pudo rechazar el cierre." });

            // Only a named owner other than the caller is notified, and the names are compared
            // without regard to case, so owner user1 and caller USER1 count as the same and no
            // notice is sent.
            if (!string.IsNullOrWhiteSpace(responsable) && !string.Equals(responsable, Usuario(), StringComparison.OrdinalIgnoreCase))
            {
                // The returned task is discarded rather than awaited, so the response does not
                // wait for the notice. Its text is the caller's name followed by " rechazo el
                // cierre del ticket", with ": " and motivo added only when motivo is not blank.
                _ = notif.EnviarAsync(
                    responsable,
                    "Cierre rechazado",
                    $"Ticket #{id}",
                    string.Concat(Usuario(), " rechazo el cierre del ticket", string.IsNullOrWhiteSpace(motivo) ? "" : string.Concat(": ", motivo)),
                    $"/Crm/HelpDesk/Tickets/{id}",
                    "helpdesk",
                    "ticket",
                    id);
            }
            return Ok(new { ok = true });
        }
        catch { return StatusCode(500, new { ok = false, error = "Error interno." }); }
    }

}
