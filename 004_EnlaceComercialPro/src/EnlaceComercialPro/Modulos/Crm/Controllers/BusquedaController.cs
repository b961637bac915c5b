/*
 * Exposes a GET endpoint at Crm/Busqueda/api that bounds the requested result count and passes it
 * to the injected search service along with the query and the caller's user id and role. It then
 * wraps the service's results in a JSON object with ok and rows.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Servicios.Busqueda;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

[Route("Crm/Busqueda")]
[Authorize(Policy = "Crm.Read")]
  [ModuloActivo("MOD_CRM")]
public class BusquedaController : Controller
{
    private readonly IBusquedaGlobalService _svc;

    public BusquedaController(IBusquedaGlobalService svc)
    {
        _svc = svc;
    }

    /// <summary>
    /// Uso interno: búsqueda global para el cuadro del topbar. Devuelve los
    /// resultados según el usuario y el rol actuales. El límite se acota
    /// server-side a 1–20 para que un cliente no pueda pedir listados gigantes.
    /// </summary>
    [HttpGet("api")]
    public async Task<IActionResult> Buscar([FromQuery] string q, [FromQuery] int top = 5)
    {
        // For example, top=0 becomes 1, top=50 becomes 20, and an omitted top stays at 5.
        top = Math.Clamp(top, 1, 20);
        // A missing or null q is sent to the service as an empty string.
        var resultados = await _svc.BuscarAsync(
            q ?? "",
            top,
            User.ObtenerIdUsuarioActual(),
            User.ObtenerRolUsuarioActual());
        return Json(new { ok = true, rows = resultados });
    }
}
