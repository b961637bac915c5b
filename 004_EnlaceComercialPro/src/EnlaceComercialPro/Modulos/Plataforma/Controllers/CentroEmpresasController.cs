/*
 * Exposes admin endpoints that pass each request to CentroEmpresasServicio and return that
 * service's status code and body unchanged through Responder. Routed actions in the payroll,
 * own-database and accounting groups are first checked against fixed lists in
 * ReglasCentroEmpresas. An unlisted action gets 404 without reaching the service. Write endpoints
 * also pass the caller's name, and reads take the database name from the query string. A missing
 * request body becomes a null database name here rather than an error.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// API del centro de empresas: nomina, base propia, comercial y contabilidad.
/// Todos exigen rol admin (`[Authorize]` en clase). Las acciones mutantes
/// validan el token antiforgery (CSRF); las consultas GET no lo validan.
/// </summary>
[Route("api/admin/centro-empresas")]
[ApiController]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
public class CentroEmpresasController : ControllerBase
{
    private readonly CentroEmpresasServicio _svc;

    /// <summary>
    /// Se inyecta el servicio del centro de empresas, que orquesta contra la plataforma
    /// (estado de licencias, conexiones, liberación y dispatch del activador).
    /// </summary>
    public CentroEmpresasController(CentroEmpresasServicio svc) => _svc = svc;

    /// <summary>
    /// Falls back to "web" when the identity or its name is null, so the service always receives a
    /// non-null user string.
    /// </summary>
    private string Usuario => User.Identity?.Name ?? "web";

    /// <summary>
    /// The service chooses both the status and the payload, and nothing is remapped here: a 409
    /// from the service reaches the client as 409 with the same body.
    /// </summary>
    private IActionResult Responder(RespuestaCentro r) => StatusCode(r.Estado, r.Cuerpo);

    /// <summary>
    /// Matching ignores case under the current culture, so a route value that differs from a listed
    /// entry only in letter case still passes. An empty list rejects every action.
    /// </summary>
    private static bool AccionValida(string[] acciones, string accion) =>
        Array.Exists(acciones, a => string.Equals(a, accion, StringComparison.CurrentCultureIgnoreCase));

    /// <summary>
    /// Devuelve el estado del centro de empresas para la vista.
    /// </summary>
    [HttpGet("")]
    public async Task<IActionResult> Estado()
    {
        return Responder(await _svc.EstadoAsync());
    }

    [HttpPost("nomina/{accion}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Nomina(string accion, [FromBody] BdDto d)
    {
        // The list check runs before the service call, so unknown payroll actions never reach the
        // service.
        if (!AccionValida(ReglasCentroEmpresas.AccionesNomina, accion))
            return NotFound();
        return Responder(await _svc.NominaAsync(accion, d?.Db, Usuario));
    }

    [HttpGet("nomina/conexiones")]
    public async Task<IActionResult> ConexionesNomina([FromQuery] string db)
    {
        return Responder(await _svc.ConexionesAsync(db));
    }

    [HttpPost("nomina/liberar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> LiberarNomina([FromBody] LiberarDto d)
    {
        // A body without Minutos, or no body at all, sends 0 minutes to the service.
        return Responder(await _svc.LiberarAsync(d?.Db, d?.Minutos ?? 0, Usuario));
    }

    [HttpPost("nomina/terminar-mantenimiento")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> TerminarMantenimientoNomina([FromBody] BdDto d)
    {
        return Responder(await _svc.TerminarMantenimientoAsync(d?.Db, Usuario));
    }

    [HttpGet("nomina/revisar-liga")]
    public async Task<IActionResult> RevisarLiga([FromQuery] string db)
    {
        return Responder(await _svc.RevisarLigaAsync(db));
    }

    [HttpGet("nomina/base-propia")]
    public async Task<IActionResult> RevisarBasePropia([FromQuery] string db)
    {
        return Responder(await _svc.RevisarBasePropiaAsync(db));
    }

    [HttpPost("nomina/base-propia/{accion}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> BasePropia(string accion, [FromBody] BdDto d)
    {
        if (!AccionValida(ReglasCentroEmpresas.AccionesBasePropia, accion))
            return NotFound();
        return Responder(await _svc.BasePropiaAsync(accion, d?.Db, Usuario));
    }

    [HttpPost("comercial/activar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ComercialActivar([FromBody] BdDto d, [FromServices] ActivadorComercial activador)
    {
        // The activator is resolved from dependency injection for this request only and handed to
        // the service, not held by the controller.
        return Responder(await _svc.ComercialActivarAsync(d?.Db, activador, Usuario));
    }

    [HttpPost("contabilidad/{accion}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Contabilidad(string accion, [FromBody] BdDto d)
    {
        // The same check applies here, against the accounting list.
        if (!AccionValida(ReglasCentroEmpresas.AccionesContabilidad, accion))
            return NotFound();
        return Responder(await _svc.ContabilidadAsync(accion, d?.Db, Usuario));
    }
}
