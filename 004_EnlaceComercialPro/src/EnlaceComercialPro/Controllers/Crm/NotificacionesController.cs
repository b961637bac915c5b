/*
 * Gives the signed-in user JSON endpoints to list, count and mark notifications read and to read
 * or save notification preferences, all through INotificacionesService. Every call is scoped by
 * the user name, which falls back to "Sistema" when the identity has none.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers.Crm;

[Authorize]
[Route("Crm/Notificaciones")]
public class NotificacionesController : Controller
{
    private readonly INotificacionesService _notif;
    private readonly IAutomationEngineService _engine;

    public NotificacionesController(INotificacionesService notif, IAutomationEngineService engine)
    { _notif = notif; _engine = engine; }

    private string Usuario() => User.Identity?.Name ?? "Sistema";

    [HttpGet("api/listar")]
    public async Task<IActionResult> Listar([FromQuery] bool soloNoLeidas = false, [FromQuery] int limit = 50)
    {
        // soloNoLeidas defaults to false and limit to 50; both are passed to the service
        // unchanged, without range checks.
        var data = await _notif.ListarAsync(Usuario(), soloNoLeidas, limit);
        return Json(new { ok = true, data });
    }

    [HttpGet("api/contador")]
    public async Task<IActionResult> Contador()
    {
        var n = await _notif.ContarNoLeidasAsync(Usuario());
        return Json(new { ok = true, count = n });
    }

    [HttpPost("api/{id:int}/marcar-leida"), ValidateAntiForgeryToken]
    public async Task<IActionResult> MarcarLeida(int id)
    {
        var ok = await _notif.MarcarLeidaAsync(id, Usuario());
        // The boolean returned by the service becomes the ok flag, so this endpoint can answer ok
        // false with status 200.
        return Json(new { ok });
    }

    [HttpPost("api/marcar-todas-leidas"), ValidateAntiForgeryToken]
    public async Task<IActionResult> MarcarTodasLeidas()
    {
        var n = await _notif.MarcarTodasLeidasAsync(Usuario());
        return Json(new { ok = true, marcadas = n });
    }

    // ---- Preferencias ----
    [HttpGet("api/preferencias")]
    public async Task<IActionResult> Preferencias()
    {
        var data = await _notif.ObtenerPreferenciasAsync(Usuario());
        return Json(new { ok = true, data });
    }

    [HttpPost("api/preferencias/guardar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarPref([FromBody] NotificacionPreferenciaDto req)
    {
        // The user is overwritten with the caller's name before saving, so a Usuario value sent in
        // the body is ignored.
        req.Usuario = Usuario();
        await _notif.GuardarPreferenciaAsync(req);
        return Json(new { ok = true });
    }
}
