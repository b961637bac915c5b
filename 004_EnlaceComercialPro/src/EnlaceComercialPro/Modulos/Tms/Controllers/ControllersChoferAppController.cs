/*
 * Exposes JSON endpoints under api/tms/chofer-app that read, grant and revoke driver app access
 * for the active company. Each action reads the company from the request items and hands the work
 * to the access service. Granting first loads the operator from the fleet service to get its phone
 * and name. Every response carries an ok flag. Any exception from the services is logged as a
 * warning and returned as a 500 with a generic message.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

/// <summary>
/// Request body shared by grant and revoke; OperadorId must be positive or both actions answer 400.
/// </summary>
public class TmsChoferAppReq
{
    public int OperadorId { get; set; }
}

/// <summary>
/// Alta y revocación del acceso de los operadores a la AppChofer,
/// siempre dentro de la empresa activa.
/// </summary>
[ApiController]
[Route("api/tms/chofer-app")]
[Authorize(Roles = "Admin,Administrador,SuperAdmin")]
public class TmsChoferAppController : ControllerBase
{
    private readonly ITmsFlotillaService _flotilla;
    private readonly IAccesoAppChofer _acceso;
    private readonly ILogger<TmsChoferAppController> _log;

    public TmsChoferAppController(
        ITmsFlotillaService flotilla,
        IAccesoAppChofer acceso,
        ILogger<TmsChoferAppController> log)
    {
        _flotilla = flotilla;
        _acceso = acceso;
        _log = log;
    }

    /// <summary>
    /// Company stored earlier in the request under the EmpresaActiva item; a missing or non-string
    /// item yields an empty string, which every action treats as no active company.
    /// </summary>
    private string Empresa =>
        HttpContext.Items.TryGetValue("EmpresaActiva", out var e) ? e as string ?? "" : "";

    /// <summary>
    /// Acting user passed to the access service, falling back to Sistema when the identity has no
    /// name.
    /// </summary>
    private string Yo => User.Identity?.Name ?? "Sistema";

    [HttpGet]
    public async Task<IActionResult> Estado()
    {
        // Without a company the answer is an empty list with ok true, not an error.
        if (string.IsNullOrEmpty(Empresa)) return Ok(new { ok = true, choferes = Array.Empty<object>() });
        try
        {
            var lista = await _acceso.EstadoAsync(Empresa);
            return Ok(new { ok = true, choferes = lista });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "ChoferApp.Estado fallo");
            return StatusCode(500, new { ok = false, error = "No se pudo consultar el estado de las apps." });
        }
    }

    [HttpPost("activar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Activar([FromBody] TmsChoferAppReq req)
    {
        if (req == null || req.OperadorId <= 0)
            return BadRequest(new { ok = false, error = "Datos incompletos." });
        if (string.IsNullOrEmpty(Empresa))
            return BadRequest(new { ok = false, error = "No hay empresa activa." });

        // The operator is loaded before the access service is called; a null result or
        // non-positive Id ends in 404 without calling it.
        var op = await _flotilla.ObtenerOperadorAsync(req.OperadorId);
        if (op == null || op.Id <= 0)
            return NotFound(new { ok = false, error = "Operador no encontrado." });

        try
        {
            var r = await _acceso.ActivarAsync(
                Empresa, op.Id, op.Telefono, op.Nombre, Yo, HttpContext.GetClientIpAddress());
            // A failed result maps to 409 when flagged as a conflict and to 400 otherwise, both
            // carrying the service's message.
            if (!r.Ok)
                return r.Conflicto
                    ? Conflict(new { ok = false, error = r.Mensaje })
                    : BadRequest(new { ok = false, error = r.Mensaje });
            // On success the caller receives the phone and PIN the driver will use, plus the
            // service's message.
            return Ok(new { ok = true, telefono = r.Telefono, pin = r.Pin, mensaje = r.Mensaje });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "ChoferApp.Activar fallo operador {Id}", req.OperadorId);
            return StatusCode(500, new { ok = false, error = "Error interno, consulta la bitacora." });
        }
    }

    [HttpPost("revocar"), ValidateAntiForgeryToken]
    public async Task<IActionResult> Revocar([FromBody] TmsChoferAppReq req)
    {
        if (req == null || req.OperadorId <= 0)
            return BadRequest(new { ok = false, error = "Datos incompletos." });
        if (string.IsNullOrEmpty(Empresa))
            return BadRequest(new { ok = false, error = "No hay empresa activa." });

        try
        {
            // Revoke passes the requested id straight to the access service with no fleet lookup;
            // a returned count of 0 means the operator had no active app and gives 404, any other
            // count gives 200.
            var n = await _acceso.RevocarAsync(Empresa, req.OperadorId, Yo, HttpContext.GetClientIpAddress());
            if (n == 0) return NotFound(new { ok = false, error = "Ese operador no tenia app activa." });
            return Ok(new { ok = true, mensaje = "Acceso de app revocado." });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "ChoferApp.Revocar fallo operador {Id}", req.OperadorId);
            return StatusCode(500, new { ok = false, error = "Error interno, consulta la bitacora." });
        }
    }
}
