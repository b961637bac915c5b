/*
 * Runs the anonymous satisfaction-survey flow, keyed by a token in the URL. A GET loads the survey
 * through ICsatService, a POST submits the rating, and a redirect leads to a thank-you page that
 * shows whether the answer was accepted.
 */
using EnlaceComercialPro.Services.Crm.HelpDesk.Csat;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers.Crm;

/// <summary>
/// Controller PÚBLICO (anónimo) para la encuesta de satisfacción que el cliente
/// recibe por email/WhatsApp y abre desde su link prepopulado.
/// </summary>
[AllowAnonymous]
[Route("Crm/Csat")]
public class CsatController : Controller
{
    private readonly ICsatService _csat;

    public CsatController(ICsatService csat)
    {
        _csat = csat;
    }

    [HttpGet("{token}")]
    public async Task<IActionResult> Encuesta(string token)
    {
        var inv = await _csat.ObtenerPorTokenAsync(token);
        // An unknown token gives 404 instead of an empty form.
        if (inv == null) return NotFound();
        ViewData["Title"] = "Encuesta de satisfacción";
        return View(inv);
    }

    [HttpPost("{token}")]
    [IgnoreAntiforgeryToken]
    public async Task<IActionResult> Responder(string token, [FromForm] byte calificacion, [FromForm] string? comentario)
    {
        var ok = await _csat.ResponderAsync(token, calificacion, comentario);
        // The service result reaches Gracias as the ok query value, next to the token.
        return RedirectToAction(nameof(Gracias), new { token, ok });
    }

    [HttpGet("{token}/gracias")]
    public IActionResult Gracias(string token, bool ok = true)
    {
        ViewData["Title"] = "Gracias";
        // Because ok defaults to true, opening the thank-you URL without it shows the success
        // state.
        ViewBag.Ok = ok;
        return View();
    }
}
