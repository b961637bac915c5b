/*
 * Serves the calendar page and a JSON event feed. Eventos fills in a default date window when the
 * caller leaves one out, then passes the range, filters and user name to the calendar service and
 * returns its result serialized as is.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Calendario;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

[Authorize(Policy = "Crm.Read")]
[Route("Crm/Calendario")]
[Filters.ModuloActivo(new[] { "MOD_CRM" })]
[Filters.RequiresPermission(new[] { "CRM.Calendario" })]
public class CalendarioController : Controller
{
    private readonly ICalendarioService _svc;

    public CalendarioController(ICalendarioService svc) { _svc = svc; }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Calendario";
        ViewBag.CrmPagina = "Calendario";
        return View("~/Modulos/Crm/Views/Calendario/Index.cshtml");
    }

    /// <summary>
    /// Endpoint que consume FullCalendar. Devuelve eventos en un rango de fechas dado.
    /// </summary>
    [HttpGet("api/eventos")]
    public async Task<IActionResult> Eventos(
        [FromQuery] DateTime? start,
        [FromQuery] DateTime? end,
        [FromQuery] bool actividades = true,
        [FromQuery] bool reservas = true)
    {
        // A missing bound defaults to one month before or two months after today's UTC date at
        // midnight, about a three-month window, and each bound is defaulted on its own.
        var s = start ?? DateTime.UtcNow.Date.AddMonths(-1);
        var e = end   ?? DateTime.UtcNow.Date.AddMonths(2);
        var eventos = await _svc.ListarEventosAsync(s, e, actividades, reservas, User.Identity?.Name);
        return new JsonResult(eventos);
    }
}
