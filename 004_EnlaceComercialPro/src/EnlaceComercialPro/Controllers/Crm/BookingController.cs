/*
 * Signed-in admin API behind the Booking + Territorios screen. It manages booking pages, lists and
 * cancels reservations, resends confirmations and exports .ics files, and manages availability
 * blocks and territories. Pages, reservations and territories go through the repository, blocks go
 * through the availability service, and emails and ICS files come from the notifications service.
 * GET routes read data, while every POST requires an antiforgery token and answers with { ok, ...
 * } JSON.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Booking;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Booking")]
public class BookingController : Controller
{
    private readonly IBookingRepository _repo;
    private readonly IBookingDisponibilidadService _disp;
    private readonly IBookingNotificacionesService _notif;
    public BookingController(IBookingRepository repo, IBookingDisponibilidadService disp, IBookingNotificacionesService notif)
    {
        _repo = repo; _disp = disp; _notif = notif;
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Booking + Territorios";
        ViewBag.SubMenu = "CrmBooking";
        // View() with no name resolves by convention, unlike the explicit view paths used by the
        // other Crm controllers.
        return View();
    }

    // === Páginas ===
    [HttpGet("api/paginas")]
    public async Task<IActionResult> ListarPaginas([FromQuery] string? usuario)
        => Json(new { ok = true, data = await _repo.ListarPaginasAsync(usuario) });

    [HttpGet("api/paginas/{id:int}")]
    public async Task<IActionResult> GetPagina(int id)
    {
        // A null page becomes a bare 404.
        var p = await _repo.GetPaginaAsync(id);
        if (p == null) return NotFound();
        return Json(new { ok = true, data = p });
    }

    [HttpPost("api/paginas/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarPagina([FromBody] BookingPaginaReq req)
    {
        // Usuario, Slug and Titulo must all be non-blank. Slug uniqueness is not checked here, and
        // the slug is what the public /book/{slug} routes look up.
        if (string.IsNullOrWhiteSpace(req.Slug) || string.IsNullOrWhiteSpace(req.Titulo) || string.IsNullOrWhiteSpace(req.Usuario))
            return BadRequest(new { ok = false, msg = "Usuario, slug y título requeridos." });
        var id = await _repo.GuardarPaginaAsync(req);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/paginas/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarPagina(int id)
    {
        // ok=true is returned whenever the repository call does not throw; no existence check is
        // made here.
        await _repo.EliminarPaginaAsync(id);
        return Json(new { ok = true });
    }

    // === Reservas listar ===
    [HttpGet("api/reservas")]
    public async Task<IActionResult> ListarReservas([FromQuery] int? idPagina)
        => Json(new { ok = true, data = await _repo.ListarReservasAsync(idPagina) });

    [HttpPost("api/reservas/{id:int}/cancelar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CancelarReserva(int id)
    {
        // The cancellation is stored first and the email is awaited afterwards, so an exception
        // while sending surfaces after the reservation is already cancelled. Unlike the public
        // flow, the response waits for the email.
        await _repo.CancelarReservaAsync(id);
        await _notif.EnviarCancelacionAsync(id);
        return Json(new { ok = true });
    }

    [HttpPost("api/reservas/{id:int}/reenviar-confirmacion")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ReenviarConfirmacion(int id)
    {
        // The service's ok and msg are passed straight through, so a failed send still answers
        // HTTP 200 with ok=false.
        var (ok, msg) = await _notif.EnviarConfirmacionAsync(id);
        return Json(new { ok, msg });
    }

    [HttpGet("api/reservas/{id:int}/ics")]
    public async Task<IActionResult> Ics(int id)
    {
        var bytes = await _notif.GenerarIcsAsync(id);
        // An empty byte array is treated as not found. Otherwise id 42, for example, downloads as
        // reserva-42.ics with type text/calendar.
        if (bytes.Length == 0) return NotFound();
        return File(bytes, "text/calendar", $"reserva-{id}.ics");
    }

    // === Bloqueos ===
    [HttpGet("api/bloqueos")]
    public async Task<IActionResult> ListarBloqueos([FromQuery] int? idPagina, [FromQuery] string? usuario)
        => Json(new { ok = true, data = await _disp.ListarBloqueosAsync(idPagina, usuario) });

    [HttpPost("api/bloqueos/crear")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CrearBloqueo([FromBody] BookingBloqueoReq req)
    {
        // The range must be strictly increasing: an end equal to the start, such as 10:00 to
        // 10:00, is rejected with 400.
        if (req.FechaFin <= req.FechaInicio)
            return BadRequest(new { ok = false, msg = "FechaFin debe ser posterior a FechaInicio." });
        // Blocks are stored through the availability service rather than the repository.
        var id = await _disp.CrearBloqueoAsync(req);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/bloqueos/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarBloqueo(int id)
    {
        await _disp.EliminarBloqueoAsync(id);
        return Json(new { ok = true });
    }

    // === Territorios ===
    [HttpGet("api/territorios")]
    public async Task<IActionResult> ListarTerritorios()
        => Json(new { ok = true, data = await _repo.ListarTerritoriosAsync() });

    [HttpGet("api/territorios/{id:int}")]
    public async Task<IActionResult> GetTerritorio(int id)
    {
        // A null territory becomes a bare 404.
        var t = await _repo.GetTerritorioAsync(id);
        if (t == null) return NotFound();
        return Json(new { ok = true, data = t });
    }

    [HttpPost("api/territorios/guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarTerritorio([FromBody] TerritorioReq req)
    {
        // Nombre and UsuarioPrimario must be non-blank; everything else is left to the repository.
        if (string.IsNullOrWhiteSpace(req.Nombre) || string.IsNullOrWhiteSpace(req.UsuarioPrimario))
            return BadRequest(new { ok = false, msg = "Nombre y usuario primario requeridos." });
        var id = await _repo.GuardarTerritorioAsync(req);
        return Json(new { ok = true, id });
    }

    [HttpPost("api/territorios/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarTerritorio(int id)
    {
        // ok=true whenever the repository call does not throw.
        await _repo.EliminarTerritorioAsync(id);
        return Json(new { ok = true });
    }
}
