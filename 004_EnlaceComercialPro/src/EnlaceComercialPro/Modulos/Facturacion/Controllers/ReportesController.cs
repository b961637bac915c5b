/*
 * Serves read-only JSON reports under api/reportes. Each report endpoint passes its query
 * parameters unchanged to the reporting service and returns the result with status 200. All
 * reports share one failure path: any exception is logged under the endpoint's name and turned
 * into the same generic 500 body, so error details never reach the caller. Only the status probe
 * opts out of the class-level authorization.
 */
using System;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

/// <summary>
/// API JSON con los reportes de Facturación. Cada endpoint exige el permiso
/// Reportes.Resumen; el gate del módulo (MOD_REPORTES_ECP) sigue siendo el
/// guarda principal.
/// </summary>
[ApiController]
[Route("api/reportes")]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_REPORTES_ECP", "MOD_COMERCIAL")]
[RequiresPermission("Reportes.*")]
[EnableRateLimiting("HeavyOpPolicy")]
public class ReportesController : ControllerBase
{
    private readonly ReportesComercialServicio _reportes;
    private readonly ILogger<ReportesController> _log;

    public ReportesController(
        ReportesComercialServicio reportes,
        ILogger<ReportesController> log)
    { _reportes = reportes; _log = log; }

    /// <summary>
    /// Logs the full exception with the endpoint name as its message. It then returns a fixed body,
    /// so every failing report looks the same to the client.
    /// </summary>
    private ObjectResult Error(Exception ex, string que)
    {
        _log.LogError(ex, que);
        return StatusCode(500, new { mensaje = "No se pudo generar el reporte." });
    }

    [HttpGet("kpis")]
    [RequiresPermission("Reportes.Resumen")]
    public async Task<IActionResult> Kpis([FromQuery] int dias = 30)
    {
        // dias is 30 when the query omits it. No range check happens here, so zero or negative
        // values reach the service as given.
        try { return Ok(await _reportes.KpisAsync(dias)); }
        catch (Exception ex) { return Error(ex, "Kpis"); }
    }

    [HttpGet("facturado-por-mes")]
    [RequiresPermission("Reportes.Resumen")]
    public async Task<IActionResult> FacturadoPorMes([FromQuery] int? aniosAtras = 1)
    {
        // aniosAtras is nullable with a default of 1. Whatever the binder produces, including
        // null, is forwarded unchanged.
        try { return Ok(await _reportes.FacturadoPorMesAsync(aniosAtras)); }
        catch (Exception ex) { return Error(ex, "FacturadoPorMes"); }
    }

    [HttpGet("top-clientes")]
    [RequiresPermission("Reportes.Resumen")]
    public async Task<IActionResult> TopClientes(
        [FromQuery] int top = 20,
        [FromQuery] int dias = 365)
    {
        // Defaults give the top 20 customers over 365 days. Both limits are forwarded unchecked.
        try { return Ok(await _reportes.TopClientesAsync(top, dias)); }
        catch (Exception ex) { return Error(ex, "TopClientes"); }
    }

    [HttpGet("top-productos")]
    [RequiresPermission("Reportes.Resumen")]
    public async Task<IActionResult> TopProductos(
        [FromQuery] int top = 20,
        [FromQuery] int? anio = null)
    {
        // anio stays null when omitted, leaving the choice of year to the service.
        try { return Ok(await _reportes.TopProductosAsync(top, anio)); }
        catch (Exception ex) { return Error(ex, "TopProductos"); }
    }

    [HttpGet("cfdis-en-limbo")]
    [RequiresPermission("Reportes.Resumen")]
    public async Task<IActionResult> CfdisLimbo(
        [FromQuery] int diasMin = 1, [FromQuery] int? diasMax = null)
    {
        // diasMin starts at 1 and diasMax stays null when omitted. How the range is applied is
        // left to the service.
        try { return Ok(await _reportes.CfdisEnLimboAsync(diasMin, diasMax)); }
        catch (Exception ex) { return Error(ex, "CfdisLimbo"); }
    }

    [HttpGet("aging-cxc")]
    [RequiresPermission("Reportes.Resumen")]
    public async Task<IActionResult> AgingCxc([FromQuery] int top = 50)
    {
        // top defaults to 50 here, larger than the other top-N reports.
        try { return Ok(await _reportes.AgingCxcAsync(top)); }
        catch (Exception ex) { return Error(ex, "AgingCxc"); }
    }

    [HttpGet("status")]
    [AllowAnonymous]  // permite a una pantalla liviana saber si la API está viva
    public IActionResult Status() => Ok(new { ok = true, modulo = "EnlaceComercialPro/Reportes", version = "1.0" });
}
