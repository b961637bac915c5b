/*
 * Runs the global search service for a query and returns its results as { ok, data }.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services.Crm.Busqueda;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Busqueda")]
public class BusquedaController : Controller
{
    private readonly IBusquedaGlobalService _svc;
    public BusquedaController(IBusquedaGlobalService svc) { _svc = svc; }

    [HttpGet("api")]
    public async Task<IActionResult> Buscar([FromQuery] string q, [FromQuery] int top = 5)
    {
        // A missing q becomes an empty string; top defaults to 5 and is passed on unchecked.
        var data = await _svc.BuscarAsync(q ?? "", top);
        return Json(new { ok = true, data });
    }
}
