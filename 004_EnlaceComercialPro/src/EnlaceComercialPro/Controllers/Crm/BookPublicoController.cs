/*
 * Public booking pages reached at /book/{slug} with no login. Every slug route first resolves the
 * page through the repository and returns 404 when none matches. Availability and reservation
 * creation go through the availability service, and emails go through the notifications service.
 * After a reservation is created, the confirmation email and, when an automation engine is
 * supplied, the RESERVA_CREADA trigger are started without being awaited. Cancellation uses the
 * token returned at reservation time: the GET shows a confirmation view and the POST cancels and
 * sends the cancellation email.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Booking;

namespace EnlaceComercialPro.Controllers.Crm;

/// <summary>
/// Página pública estilo Calendly. Sin login. URL: /book/{slug}
/// Devuelve HTML con formulario que llama la API de disponibilidad y reservar.
/// </summary>
[AllowAnonymous]
[Route("book")]
public class BookPublicoController : Controller
{
    private readonly IBookingRepository _repo;
    private readonly IBookingDisponibilidadService _disp;
    private readonly IBookingNotificacionesService _notif;

    public BookPublicoController(IBookingRepository repo, IBookingDisponibilidadService disp, IBookingNotificacionesService notif)
    {
        _repo = repo; _disp = disp; _notif = notif;
    }

    [HttpGet("{slug}")]
    public async Task<IActionResult> Index(string slug)
    {
        var pag = await _repo.GetPaginaPorSlugAsync(slug);
        if (pag == null) return NotFound();
        ViewData["Title"] = pag.Titulo;
        return View("~/Views/Crm/Booking/Publico.cshtml", pag);
    }

    [HttpGet("{slug}/disponibilidad")]
    public async Task<IActionResult> Disponibilidad(string slug, [FromQuery] DateTime fecha)
    {
        var pag = await _repo.GetPaginaPorSlugAsync(slug);
        if (pag == null) return NotFound();
        // Availability is computed for the page's internal IdPagina, not the slug, on the date
        // bound from the query string.
        var d = await _disp.ObtenerDisponibilidadAsync(pag.IdPagina, fecha);
        return Json(new { ok = true, data = d });
    }

    [HttpPost("{slug}/reservar")]
    [IgnoreAntiforgeryToken]
    public async Task<IActionResult> Reservar(string slug, [FromBody] BookingReserva req,
        [FromServices] EnlaceComercialPro.Services.Crm.Automatizacion.IAutomationEngineService? engine = null)
    {
        var pag = await _repo.GetPaginaPorSlugAsync(slug);
        if (pag == null) return NotFound();
        if (string.IsNullOrWhiteSpace(req.ClienteNombre) || string.IsNullOrWhiteSpace(req.ClienteEmail))
            return BadRequest(new { ok = false, msg = "Nombre y email requeridos." });

        // Any IdPagina or Estado sent by the client is overwritten, so the route's slug decides
        // the page and every public booking starts as CONFIRMADA.
        req.IdPagina = pag.IdPagina;
        req.Estado = "CONFIRMADA";

        try
        {
            // Returns the new id and its cancellation token; an InvalidOperationException from
            // this call becomes a 409 Conflict carrying its message.
            var (id, token) = await _disp.CrearReservaSeguraAsync(req);
            // Enviar confirmación (no bloqueante)
            _ = _notif.EnviarConfirmacionAsync(id);
            // Disparar automatización RESERVA_CREADA
            if (engine != null)
            {
                // The returned task is discarded, so the response does not wait for automation.
                // The payload sends fechaInicio in round-trip "o" format, and
                // entidadTipo/entidadId point at the reservation. This branch is skipped when
                // engine is null.
                _ = engine.EvaluarTriggerAsync("RESERVA_CREADA", new Dictionary<string, object?>
                {
                    ["idReserva"] = id,
                    ["idPagina"] = pag.IdPagina,
                    ["slug"] = pag.Slug,
                    ["vendedor"] = pag.Usuario,
                    ["clienteNombre"] = req.ClienteNombre,
                    ["clienteEmail"] = req.ClienteEmail,
                    ["fechaInicio"] = req.FechaInicio.ToString("o"),
                    ["entidadTipo"] = "Reserva",
                    ["entidadId"] = id
                });
            }
            // The token returned here is the key that the cancelar/{token} routes use later.
            return Json(new { ok = true, id, token });
        }
        catch (InvalidOperationException ex)
        {
            return Conflict(new { ok = false, msg = ex.Message });
        }
    }

    [HttpGet("cancelar/{token}")]
    public async Task<IActionResult> CancelarVista(string token)
    {
        var r = await _disp.ObtenerPorTokenAsync(token);
        // A lookup miss gives 404 with a plain text message instead of the view.
        if (r == null) return NotFound("Token inválido o reserva ya cancelada.");
        ViewData["Title"] = "Cancelar reserva";
        ViewBag.Token = token;
        return View("~/Views/Crm/Booking/Cancelar.cshtml", r);
    }

    [HttpPost("cancelar/{token}")]
    [IgnoreAntiforgeryToken]
    public async Task<IActionResult> CancelarPost(string token, [FromForm] string? motivo)
    {
        var r = await _disp.ObtenerPorTokenAsync(token);
        if (r == null) return NotFound();
        // The reservation is read first so its IdReserva is available for the email. A false
        // result means nothing was cancelled, so no email is sent and the view shows the
        // already-cancelled message.
        var ok = await _disp.CancelarPorTokenAsync(token, motivo);
        if (ok) await _notif.EnviarCancelacionAsync(r.IdReserva);
        ViewData["Title"] = "Reserva cancelada";
        ViewBag.Mensaje = ok ? "Tu reserva fue cancelada. Te enviamos un correo de confirmación." : "La reserva ya estaba cancelada.";
        return View("~/Views/Crm/Booking/CancelarConfirmacion.cshtml");
    }
}
