/*
 * Serves the anonymous satisfaction survey reached through a token in the URL. The GET shows the
 * survey, a closed notice or a uniform 404 page. The two POSTs record either a rating or a
 * solved/not-solved answer through ICsatService, then redirect to the thank-you page. All ticket
 * state stays behind the service, keyed by the token. The controller only trims input, filters
 * query values and passes the outcome along in the redirect query string, so the flow is GET
 * survey, then POST Responder or Confirmar, then GET Gracias.
 */
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

/// <summary>
/// Encuesta publica de satisfaccion (CSAT), accesible desde el correo por el link firmado
/// /Crm/Csat/{token} sin iniciar sesion (la anonimidad la da el token). Mientras el ticket
/// esta Resuelto: califica (estrellas + comentario). Cuando el cliente respondio que NO
/// quedo solucionado, el ticket queda Reabierto y tambien puede confirmar que SI se solucionó → vuelve a Resuelto.
/// Patron de seguridad igual que PortalClienteController.Documento: 404 uniforme ante
/// token invalido/revocado/vencido (sin enumeracion de estado), filtro de modulo activo.
/// </summary>
[AllowAnonymous]
[Route("Crm/Csat")]
[Filters.ModuloActivo("MOD_CRM")]
public class CsatController : Controller
{
    private readonly ICsatService _csat;

    public CsatController(ICsatService csat) => _csat = csat;

    [HttpGet("{token}")]
    public async Task<IActionResult> Encuesta(string token, [FromQuery] byte? c = null, [FromQuery] string? r = null)
    {
        // A null result covers every unusable token. Only a non-null invitation reaches the view
        // choice, which then depends solely on inv.TicketDescartado.
        var inv = await _csat.ObtenerPorTokenAsync(token);
        if (inv is null)
        {
            // Uniforme con el portal de documentos: nunca revelar si el token existio/expiro/se reemplazo.
            Response.StatusCode = StatusCodes.Status404NotFound;
            ViewBag.Invalido = true;
            ViewData["Title"] = "Enlace no válido";
            return View("EncuestaInvalida");
        }

        ViewBag.Invalido = false;
        ViewBag.AntiForgery = "";       // sin token CSRF: el <meta name="antiforgery"> del Layout no aplica aqui

        // Estado de la interaccion, para que el GET refleje el resultado del click del correo (doble opt-in);
        // validado defensivamente vs el rango aceptado de calificacion (1-5) para no colar valores arbitrarios al ViewBag.
        ViewBag.ResultadoRespuesta = r is "ok" or "no" ? r : null;
        // For ?c=4&r=ok both values reach the view, while c=0, c=9 or r=maybe leave the matching
        // entry unset, so the view reads null.
        if (c is >= 1 and <= 5) ViewBag.Calificacion = c;

        // ViewData explicito: sin el, Layout cae al "Tickets" del primer nav-item (Dashboard GLPI),
        // igual que el carrito de portal-cliente. Sin boton "Volver" (vista anonima).
        ViewData["Title"] = inv.TicketDescartado ? "Encuesta de satisfacción" : $"Encuesta · {inv.TicketCodigo}";
        ViewData["Accion"]    = "CustomerSatisfactionSurvey";
        ViewData["Modulo"]    = "Tickets";

        // Ticket descartado: el token se invalido (no se exponen datos), solo cierre amable.
        return inv.TicketDescartado ? View("EncuestaCerrada") : View(inv);
    }

    [HttpPost("{token}")]
    [IgnoreAntiforgeryToken]   // publica anonima: el token opaco ES la autorizacion (refuerza .cshtml.cs)
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicFormPolicy")]
    public async Task<IActionResult> Responder(string token, [FromForm] byte calificacion, [FromForm] string? comentario)
    {
        // An over-long comment is cut to its first 1000 characters rather than rejected, and the
        // rating byte is not range-checked here, so the service alone decides whether ok is true.
        if (comentario is not null && comentario.Length > 1000) comentario = comentario[..1000];
        // The boolean result travels only as a query value of the redirect, so reloading the
        // thank-you page never posts the answer again.
        var ok = await _csat.ResponderAsync(token, calificacion, comentario);
        // Patron PRG: redirige a la pagina de agradecimiento con el resultado.
        return RedirectToAction(nameof(Gracias), new { token, ok });
    }

    /// <summary>Respuesta del cliente sobre si su ticket Resuelto quedó solucionado.</summary>
    [HttpPost("{token}/confirmar")]
    [IgnoreAntiforgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicFormPolicy")]
    public async Task<IActionResult> Confirmar(string token, [FromForm] string decision, [FromForm] byte? calificacion, [FromForm] string? texto)
    {
        if (texto is not null && texto.Length > 1000) texto = texto[..1000];
        // Only "si" in any letter case counts as solved; "no", any other word, or an empty or
        // missing field all mean not solved.
        var solucionado = string.Equals(decision, "si", StringComparison.OrdinalIgnoreCase);
        var ok = await _csat.ConfirmarSolucionAsync(token, solucionado, calificacion, texto);
        // The decision is normalized to "si" or "no", so Gracias never receives the raw form text.
        return RedirectToAction(nameof(Gracias), new { token, ok, decision = solucionado ? "si" : "no" });
    }

    [HttpGet("{token}/gracias")]
    public IActionResult Gracias(string token, bool ok = true, string? decision = null)
    {
        // Gracias renders only from its query values and never looks the token up. When ok is
        // absent it defaults to true.
        ViewData["Title"] = "Gracias";
        ViewBag.Ok = ok;
        ViewBag.Decision = decision;
        ViewBag.Token = token;
        return View();
    }
}
