/*
 * Serves the public booking page for a slug, returns a day's free times, creates pending bookings
 * from anonymous visitors, and lets them cancel through a token link. Every action starts by
 * resolving the page or booking, so an unknown slug gives 404 and an unknown token gives the
 * invalid-link view. Booking runs in a fixed order: honeypot, field checks and clean-up, date
 * window, per-email and per-page throttle, slot creation, then fire-and-forget confirmation e-mail
 * and automation trigger. Cancellation reads the booking, cancels it, awaits the cancellation
 * e-mail, and builds its message from the booking's prior state.
 */
using EnlaceComercialPro.Services.Crm;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Booking;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using System.Net.Mail;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Crm.Controllers
{
    /// <summary>
    /// Página pública de reserva de citas (anónima, sin BaseController) accesible en
    /// /book/{slug} para que un cliente del usuario comercial agende una cita.
    /// </summary>
    [AllowAnonymous]
    [Route("book")]
    public class BookPublicoController : Controller
    {
        private readonly IBookingRepository _repo;
        private readonly IBookingDisponibilidadService _disp;
        private readonly IBookingNotificacionesService _notif;
        /// <summary>
        /// Used instead of the request's own services for the background e-mail, because scoped
        /// services resolved for this request are disposed once the response completes.
        /// </summary>
        private readonly IServiceScopeFactory _scopes;
        private readonly ICrmDbContext _crm;

        // Throttle anti-abuso: por email se limita el número de reservas creadas en 24h
        // con la misma cuenta; por página se limita el total de creaciones por 24h.
        private const int MaxReservasPorEmail24h = 3;
        /// <summary>
        /// Both limits are compared with &gt;=, so with 3 the fourth booking from the same e-mail
        /// inside the window is refused.
        /// </summary>
        private const int MaxReservasPorPagina24h = 40;

        public BookPublicoController(IBookingRepository repo, IBookingDisponibilidadService disp,
            IBookingNotificacionesService notif, IServiceScopeFactory scopes, ICrmDbContext crm)
        {
            _repo = repo;
            _disp = disp;
            _notif = notif;
            _scopes = scopes;
            _crm = crm;
        }

        [HttpGet("{slug}")]
        public async Task<IActionResult> Index(string slug)
        {
            // The page is looked up only by the slug in the URL.
            var pagina = await _repo.GetPaginaPorSlugAsync(slug);
            if (pagina == null) return NotFound();

            ViewData["Title"] = pagina.Titulo;
            return View("PublicoIndex", pagina);
        }

        [HttpGet("{slug}/disponibilidad")]
        [EnableRateLimiting("PublicDocPolicy")]
        public async Task<IActionResult> Disponibilidad(string slug, [FromQuery] DateTime fecha)
        {
            var pagina = await _repo.GetPaginaPorSlugAsync(slug);
            if (pagina == null) return NotFound();

            // Dates outside the inclusive window from today to today plus DiasMaxAntelacion are
            // not an error: they come back as ok with the day disabled and offset 0, so the page
            // simply shows no slots. For example, asking for yesterday gives DiaHabilitado false.
            if (fecha.Date < DateTime.Today || fecha.Date > DateTime.Today.AddDays(PoliticasBooking.DiasMaxAntelacion))
                return Json(new { ok = true, disponibilidad = new DisponibilidadDiaDto { Fecha = fecha.Date, DiaHabilitado = false }, offsetMinutos = 0 });

            var dia = await _disp.ObtenerDisponibilidadAsync(pagina.IdPagina, fecha);

            // El cliente no tiene por qué compartir la misma zona horaria que el agente: el
            // backend devuelve el desplazamiento (en minutos) de esa fecha en la zona del
            // agente, para que la página pública etiquete los horarios del cliente correctamente.
            var offsetMinutos = (int)TimeZoneInfo.Local.GetUtcOffset(fecha.Date.AddHours(12)).TotalMinutes;

            return Json(new { ok = true, disponibilidad = dia, offsetMinutos });
        }

        [HttpPost("{slug}/reservar")]
        [IgnoreAntiforgeryToken]
        [EnableRateLimiting("PublicFormPolicy")]
        public async Task<IActionResult> Reservar(string slug, [FromBody] BookingReserva req,
            [FromServices] IAutomationEngineService? engine = null)
        {
            var pagina = await _repo.GetPaginaPorSlugAsync(slug);
            if (pagina == null) return NotFound();

            // "DOM-ID-honeypot": un campo oculto trampa que solo rellenan scrapers/bots;
            // se responde 200 sin crear nada para no revelar al bot que fue detectado.
            if (!string.IsNullOrEmpty(req.Website))
                return Json(new { ok = true, idReserva = 0, tokenCancelacion = "" });

            if (string.IsNullOrWhiteSpace(req.ClienteNombre) || string.IsNullOrWhiteSpace(req.ClienteEmail))
                return BadRequest(new { ok = false, error = "Nombre y correo son obligatorios." });

            // ⚙️ Validación estricta contra inyección de cabeceras en el correo: sin saltos de
            // línea, separadores ni espacios, y con formato exacto
            req.ClienteEmail = req.ClienteEmail.Trim();
            if (req.ClienteEmail.IndexOfAny(new[] { '\r', '\n', ',', ';', ' ' }) >= 0
                || !MailAddress.TryCreate(req.ClienteEmail, out var direccion)
                || direccion.Address != req.ClienteEmail)
                return BadRequest(new { ok = false, error = "Correo inválido." });
            // Line breaks in name and phone are collapsed to one space, so "Ana\r\nPérez" becomes
            // "Ana Pérez".
            req.ClienteNombre = Regex.Replace(req.ClienteNombre, @"[\r\n]+", " ").Trim();
            if (req.ClienteTelefono != null) req.ClienteTelefono = Regex.Replace(req.ClienteTelefono, @"[\r\n]+", " ").Trim();

            // Over-long text fields are cut to fixed lengths rather than rejected.
            if (req.ClienteNombre.Length > 200) req.ClienteNombre = req.ClienteNombre.Substring(0, 200);
            if (req.ClienteEmail.Length > 255) req.ClienteEmail = req.ClienteEmail.Substring(0, 255);
            if (req.ClienteTelefono?.Length > 40) req.ClienteTelefono = req.ClienteTelefono.Substring(0, 40);
            if (req.Notas?.Length > 300) req.Notas = req.Notas.Substring(0, 300);

            // This compares the full start time. The lower bound is midnight of yesterday, so any
            // time on the previous day still passes.
            if (req.FechaInicio < DateTime.Today.AddDays(-1) || req.FechaInicio > DateTime.Today.AddDays(PoliticasBooking.DiasMaxAntelacion))
                return BadRequest(new { ok = false, error = "La fecha está fuera del rango permitido." });

            // The page id from the slug overwrites whatever id the client sent, so a booking
            // always lands on the page in the URL.
            req.IdPagina = pagina.IdPagina;
            // Público nunca puede elegir "Confirmada" directamente: siempre queda pendiente
            // hasta que el agente la confirme desde su propio CRM.
            req.Estado = "Pendiente";

            // Counting uses the trimmed, validated e-mail, so extra spaces around the same address
            // do not escape the per-email limit.
            var (reservasEmail, reservasPagina) = await _repo.ContarRecientesAsync(pagina.IdPagina, req.ClienteEmail);
            if (reservasEmail >= MaxReservasPorEmail24h)
                return StatusCode(StatusCodes.Status429TooManyRequests, new { ok = false, error = "Demasiadas reservas con este correo en poco tiempo. Inténtalo de nuevo mañana." });
            if (reservasPagina >= MaxReservasPorPagina24h)
                return StatusCode(StatusCodes.Status429TooManyRequests, new { ok = false, error = "Esta página está recibiendo demasiadas reservas en este momento. Inténtalo más tarde." });

            try
            {
                // Returns the new booking id and the token that the cancellation link needs. A
                // slot problem surfaces as BookingSlotException.
                var (id, token) = await _disp.CrearReservaSeguraAsync(req);

                // El correo de confirmación se envía en segundo plano, en su propio scope,
                // para no retrasar la respuesta al cliente.
                var scopes = _scopes;
                // Not awaited: the response goes out while the e-mail is sent, and any failure
                // there is swallowed.
                _ = Task.Run(async () =>
                {
                    try
                    {
                        using var scope = scopes.CreateScope();
                        // Resolved inside the new scope so that the notification service outlives
                        // the request.
                        await ((IBookingNotificacionesService)scope.ServiceProvider.GetService(typeof(IBookingNotificacionesService))!)
                            .EnviarConfirmacionAsync(id);
                    }
                    catch { /* best-effort */ }
                });

                // The engine is an optional parameter filled from the container; when it is null,
                // no automation fires.
                if (engine != null)
                {
                    // Not awaited either, and it runs on the request's engine instance. The
                    // payload sends the id under both IdReserva and BookingReservaId, and the
                    // start time in 24-hour yyyy-MM-dd HH:mm form.
                    _ = engine.EvaluarTriggerAsync("BookingProgramado", new Dictionary<string, object?>
                    {
                        ["IdReserva"] = id,
                        ["IdPagina"] = pagina.IdPagina,
                        ["Slug"] = pagina.Slug,
                        ["Usuario"] = pagina.Usuario,
                        ["Cliente_Nombre"] = req.ClienteNombre,
                        ["Cliente_Email"] = req.ClienteEmail,
                        ["FechaInicio"] = req.FechaInicio.ToString("yyyy-MM-dd HH:mm"),
                        ["Estado"] = "Pendiente",
                        ["BookingReservaId"] = id
                    });
                }

                // The token is returned so the client can build its cancellation link.
                return Json(new { ok = true, idReserva = id, tokenCancelacion = token });
            }
            catch (BookingSlotException ex)
            {
                // A slot conflict returns 409 with the service's own message, so the visitor can
                // pick another time.
                return Conflict(new { ok = false, error = ex.Message });
            }
            catch (Exception)
            {
                // Any other failure returns a generic 500 with no exception details.
                return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "No se pudo crear la reserva. Inténtalo de nuevo." });
            }
        }

        /// <summary>
        /// Sets status 404 on the response but still renders the result view, flagged as an invalid
        /// link.
        /// </summary>
        private IActionResult EnlaceCancelacionInvalido()
        {
            Response.StatusCode = StatusCodes.Status404NotFound;
            ViewData["Title"] = "Enlace no válido";
            ViewBag.EnlaceInvalido = true;
            ViewBag.CancelacionCompletada = false;
            ViewBag.Mensaje = "El enlace de cancelación no es válido o ha caducado.";
            return View("CancelarResultado");
        }

        [HttpGet("cancelar/{token}")]
        public async Task<IActionResult> CancelarVista(string token)
        {
            // GET only reads and shows the booking; cancellation happens only through the POST.
            var reserva = await _disp.ObtenerPorTokenAsync(token);
            if (reserva == null) return EnlaceCancelacionInvalido();
            ViewData["Title"] = "Cancelar tu cita";
            ViewBag.Token = token;

            return View("CancelarReserva", reserva);
        }

        [HttpPost("cancelar/{token}")]
        [IgnoreAntiforgeryToken]
        [EnableRateLimiting("PublicFormPolicy")]
        public async Task<IActionResult> CancelarPost(string token, [FromForm] string? motivo)
        {
            // ⚙️ Sanitizar tamaño del motivo (truncar a 500 chars)
            if (motivo != null && motivo.Length > 500)
                motivo = motivo.Substring(0, 500);

            // Leemos la reserva antes de cancelar para poder notificar al cliente y
            // explicar el resultado.
            var reserva = await _disp.ObtenerPorTokenAsync(token);
            // The booking is read first so its id and earlier state stay available after it has
            // been cancelled.
            if (reserva == null) return EnlaceCancelacionInvalido();

            var ok = await _disp.CancelarPorTokenAsync(token, motivo);

            bool notificado = false;
            if (ok)
            {
                // Unlike the booking e-mail, this one is awaited. Item1 of the returned tuple
                // decides the message, and an exception counts as not notified.
                try { notificado = (await _notif.EnviarCancelacionAsync(reserva.IdReserva)).Item1; } catch { notificado = false; }
            }

            ViewData["Title"] = ok ? "Cita cancelada" : "No se pudo cancelar";
            ViewBag.CancelacionCompletada = ok;
            // When cancellation fails, a booking that was not already cancelled and whose start is
            // now or earlier gets the "already passed" message. Any other failure, such as one
            // that was already cancelled, gets the generic one.
            ViewBag.Mensaje = ok
                ? (notificado
                    ? "Tu cita ha sido cancelada. Te hemos enviado un correo de confirmación."
                    : "Tu cita ha sido cancelada.")
                : (reserva.Estado != "Cancelada" && reserva.FechaInicio <= DateTime.Now
                    ? "No se puede cancelar una cita que ya ha pasado."
                    : "Esta cita ya estaba cancelada o no se pudo cancelar.");
            return View("CancelarResultado");
        }
    }
}
