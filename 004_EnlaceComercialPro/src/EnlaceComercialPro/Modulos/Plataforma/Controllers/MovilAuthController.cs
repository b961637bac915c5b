/*
 * Exposes the mobile sign-in API. Login passes the request body and the client IP to
 * MovilLoginServicio and returns a token with the user, companies, default company and modules.
 * Logout and yo require the MovilToken scheme and identify the user by the mov_uid claim. Every
 * action catches exceptions, logs them and answers 500 with ok false.
 */
using EnlaceComercialPro.Services.Movil;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.Logging;
using System.Diagnostics;
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

[ApiController]
[Route("api/movil/v1/auth")]
[IgnoreAntiforgeryToken]
public class MovilAuthController : ControllerBase
{
    private readonly MovilLoginServicio _svc;
    private readonly ILogger<MovilAuthController> _log;

    public MovilAuthController(MovilLoginServicio svc, ILogger<MovilAuthController> log)
    {
        _svc = svc;
        _log = log;
    }

    [HttpPost("login")]
    [AllowAnonymous]
    [EnableRateLimiting("LoginPolicy")]
    public async Task<IActionResult> Login([FromBody] MovilLoginReq req)
    {
        try
        {
            // Started before the service call, so the elapsed time includes the whole sign-in
            // attempt.
            var retraso = Stopwatch.StartNew();
            var ip = HttpContext.Connection.RemoteIpAddress?.ToString() ?? "";
            var r = await _svc.LoginAsync(req, ip);

            // Respuesta uniforme ante cualquier error: se completa un retraso
            // aleatorio para no revelar el motivo por el tiempo de respuesta.
            if (!r.Ok)
            {
                // Pads failures up to a random target below 400 ms. For example, a target of 300
                // with 120 ms elapsed waits 180 ms. If the service already took longer than the
                // target, the result is negative and there is no wait.
                var espera = Random.Shared.Next(0, 400) - (int)retraso.ElapsedMilliseconds;
                if (espera > 0) await Task.Delay(espera);
                return Ok(new { ok = false, mensaje = r.Mensaje, requiere2fa = r.Requiere2fa });
            }
            // A successful result is taken to always carry Info.
            var i = r.Info!;
            return Ok(new
            {
                ok = true, token = r.Token,
                usuario = new { usuario = i.Usuario, nombre = i.Nombre, rol = i.Rol },
                empresas = Empresas(i), empresaDefault = i.EmpresaDefault, modulos = MovilLoginServicio.Modulos(i)
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[Movil/Auth] Error en login.");
            return StatusCode(500, new { ok = false, mensaje = "Ocurrió un error al iniciar sesión." });
        }
    }

    [HttpPost("logout")]
    [Authorize(AuthenticationSchemes = "MovilToken")]
    public async Task<IActionResult> Logout()
    {
        try
        {
            // A missing or non-numeric claim skips the service call, but the response is still ok
            // true.
            if (int.TryParse(User.FindFirst("mov_uid")?.Value, out var uid))
                await _svc.CerrarSesionAsync(uid, User.Identity?.Name);
            return Ok(new { ok = true });
        }
        catch (Exception ex) { _log.LogError(ex, "[Movil/Auth] Error al cerrar sesión."); return StatusCode(500, new { ok = false, mensaje = "Ocurrió un error al cerrar la sesión." }); }
    }

    [HttpGet("yo")]
    [Authorize(AuthenticationSchemes = "MovilToken")]
    public async Task<IActionResult> Yo()
    {
        try
        {
            // Re-lee el perfil en vivo: si el usuario fue desactivado/eliminado o
            // le revocaron permisos, se refleja en la app al refrescarse.
            int.TryParse(User.FindFirst("mov_uid")?.Value, out var uid);
            // When the claim is missing or unparsable, uid stays 0 and is passed on as is. A null
            // profile becomes 401.
            var i = await _svc.PerfilAsync(uid);
            if (i == null) return Unauthorized();
            // empresaActiva is null unless HttpContext.Items holds a string under config-acceso.
            return Ok(new
            {
                ok = true,
                usuario = new { usuario = i.Usuario, nombre = i.Nombre, rol = i.Rol },
                empresas = Empresas(i), empresaDefault = i.EmpresaDefault, modulos = MovilLoginServicio.Modulos(i),
                empresaActiva = HttpContext.Items.TryGetValue("config-acceso", out var c1) ? c1 as string : null
            });
        }
        catch (Exception ex) { _log.LogError(ex, "[Movil/Auth] Error al leer perfil."); return StatusCode(500, new { ok = false, mensaje = "Ocurrió un error al obtener el perfil." }); }
    }

    /// <summary>
    /// Maps each pair from the service to an object with id from Item1 and nombre from Item2.
    /// </summary>
    private object[] Empresas(MovilUsuarioInfo info)
        => _svc.Empresas(info).Select(e => (object)new { id = e.Item1, nombre = e.Item2 }).ToArray();
}
