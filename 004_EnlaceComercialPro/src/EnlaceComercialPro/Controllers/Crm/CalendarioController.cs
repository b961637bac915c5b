/*
 * Serves the CRM calendar page and an events feed that merges activities and reservations for a
 * date window through the calendar service.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services.Crm.Calendario;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Calendario")]
public class CalendarioController : Controller
{
    private readonly ICalendarioService _svc;
    public CalendarioController(ICalendarioService svc) { _svc = svc; }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Calendario CRM";
        ViewBag.SubMenu = "CrmCalendario";
        return View("~/Views/Crm/Calendario/Index.cshtml");
    }

    [HttpGet("api/eventos")]
    public async Task<IActionResult> Eventos(
        [FromQuery] DateTime? start, [FromQuery] DateTime? end,
        [FromQuery] bool actividades = true, [FromQuery] bool reservas = true)
    {
        // A missing start falls back to one month before today and a missing end to two months
        // after, so a request with neither covers three months around today.
        var desde = start ?? DateTime.Today.AddMonths(-1);
        var hasta = end ?? DateTime.Today.AddMonths(2);
        var data = await _svc.ListarEventosAsync(desde, hasta, actividades, reservas);
        // A bare array is returned instead of the { ok, data } wrapper used elsewhere.
        return Json(data);  // FullCalendar espera array directo
    }
}
