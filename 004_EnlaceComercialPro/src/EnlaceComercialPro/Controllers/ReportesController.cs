/*
 * Exposes read-only report endpoints under api/reportes. Every action except Status passes its
 * query parameters to one ReportesBritevexService method and returns the result as 200 JSON. Those
 * actions all share one shape: call the service, and on any exception log it with a short tag
 * taken from the route, then answer 500 with the exception message. The three kardex actions that
 * take productoId reject zero or negative ids with 400 before the service is called. Access is
 * gated at class level by [Authorize] and the RequiresModule filter with two module codes, and
 * Status opts out of authorization with [AllowAnonymous].
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// API de lectura para graficas y tablas avanzadas (Dashboard PoC).
/// </summary>
[ApiController]
[Route("api/reportes")]
[Authorize]
[RequiresModule("MOD_REPORTES_ECP", "MOD_COMERCIAL")]
public class ReportesController : ControllerBase
{
    /// <summary>
    /// Injected report service that every data action delegates to, so the controller holds no
    /// query logic of its own.
    /// </summary>
    private readonly ReportesBritevexService _reportes;
    /// <summary>
    /// Typed logger whose category is this controller; each catch block passes a tag that mirrors
    /// the action's route.
    /// </summary>
    private readonly ILogger<ReportesController> _log;

    public ReportesController(ReportesBritevexService reportes, ILogger<ReportesController> log)
    {
        _reportes = reportes;
        _log = log;
    }

    /// <summary>
    /// dias defaults to 30 when omitted and is passed on with no range check here.
    /// </summary>
    [HttpGet("kpis")]
    public async Task<IActionResult> Kpis([FromQuery] int dias = 30)
    {
        try
        {
            var kpis = await _reportes.KpisAsync(dias);
            return Ok(kpis);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "kpis");
            // Any exception type maps to 500, with ex.Message as the error field; the same pattern
            // repeats in every action below.
            return StatusCode(500, new { error = ex.Message });
        }
    }

    /// <summary>
    /// aniosAtras is nullable with default 1, so an omitted parameter sends 1, but the service call
    /// must still accept a null value.
    /// </summary>
    [HttpGet("facturado-por-mes")]
    public async Task<IActionResult> FacturadoPorMes([FromQuery] int? aniosAtras = 1)
    {
        try
        {
            var datos = await _reportes.FacturadoPorMesAsync(aniosAtras);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "facturado-por-mes");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    /// <summary>
    /// Two independent defaults apply, top=20 and dias=365, so a request with only top=5 still
    /// sends dias=365.
    /// </summary>
    [HttpGet("top-clientes")]
    public async Task<IActionResult> TopClientes([FromQuery] int top = 20, [FromQuery] int dias = 365)
    {
        try
        {
            var datos = await _reportes.TopClientesAsync(top, dias);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "top-clientes");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    /// <summary>
    /// Unlike TopClientes, the period is a nullable year rather than a day count, and null is
    /// passed through when anio is omitted.
    /// </summary>
    [HttpGet("top-productos")]
    public async Task<IActionResult> TopProductos([FromQuery] int top = 20, [FromQuery] int? anio = null)
    {
        try
        {
            var datos = await _reportes.TopProductosAsync(top, anio);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "top-productos");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    [HttpGet("cfdis-en-limbo")]
    public async Task<IActionResult> CfdisLimbo([FromQuery] int diasMin = 1, [FromQuery] int diasMax = 30)
    {
        try
        {
            // The bounds default to 1 and 30 and are forwarded in that order without being
            // compared.
            var datos = await _reportes.CfdisEnLimboAsync(diasMin, diasMax);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "cfdis-en-limbo");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    [HttpGet("aging-cxc")]
    public async Task<IActionResult> AgingCxc([FromQuery] int top = 50)
    {
        try
        {
            var datos = await _reportes.AgingCxcAsync(top);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "aging-cxc");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    // ---------------- Kardex por producto (PoC) ----------------

    [HttpGet("kardex/buscar-productos")]
    public async Task<IActionResult> BuscarProductos([FromQuery] string q = "", [FromQuery] int max = 20)
    {
        try
        {
            // With no query, the service gets an empty q and max 20.
            var datos = await _reportes.BuscarProductosAsync(q, max);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "buscar-productos");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    [HttpGet("kardex/almacenes")]
    public async Task<IActionResult> Almacenes()
    {
        try
        {
            var datos = await _reportes.AlmacenesAsync();
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "almacenes");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    [HttpGet("kardex/movimientos")]
    public async Task<IActionResult> KardexMovimientos(
        [FromQuery] long productoId,
        [FromQuery] DateTime? from = null,
        [FromQuery] DateTime? to = null,
        [FromQuery] long? depotId = null)
    {
        // productoId is a non-nullable long, so a missing query value binds as 0; this guard turns
        // both missing and negative ids into 400 before any service call.
        if (productoId <= 0) return BadRequest(new { error = "productoId requerido." });
        try
        {
            // from, to and depotId stay null when omitted, and the service receives them as is.
            var datos = await _reportes.KardexMovimientosAsync(productoId, from, to, depotId);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "kardex-movimientos");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    [HttpGet("kardex/analisis")]
    public async Task<IActionResult> KardexAnalisis(
        [FromQuery] long productoId,
        [FromQuery] int diasHistorial = 90)
    {
        // Same guard as KardexMovimientos: a missing or non-positive id never reaches the service.
        if (productoId <= 0) return BadRequest(new { error = "productoId requerido." });
        try
        {
            var datos = await _reportes.KardexAnalisisAsync(productoId, diasHistorial);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "kardex-analisis");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    [HttpGet("kardex/clientes")]
    public async Task<IActionResult> KardexClientes(
        [FromQuery] long productoId,
        [FromQuery] int dias = 365,
        [FromQuery] int top = 20)
    {
        if (productoId <= 0) return BadRequest(new { error = "productoId requerido." });
        try
        {
            // The argument order differs from TopClientesAsync: this service call takes
            // (productoId, dias, top), while the other takes (top, dias).
            var datos = await _reportes.TopClientesProductoAsync(productoId, dias, top);
            return Ok(datos);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "kardex-clientes");
            return StatusCode(500, new { error = ex.Message });
        }
    }

    /// <summary>
    /// This is the only action with no service call and no try/catch, and [AllowAnonymous] lifts
    /// the authorization requirement so it returns a fixed payload.
    /// </summary>
    [HttpGet("status")]
    [AllowAnonymous]
    public IActionResult Status()
    {
        return Ok(new { ok = true, modulo = "Reportes Avanzados", version = "PoC-1.0" });
    }
}
