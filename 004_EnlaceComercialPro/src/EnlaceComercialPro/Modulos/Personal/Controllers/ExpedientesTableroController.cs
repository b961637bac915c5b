/*
 * Serves the staff dashboard and an employee summary card by reading through ExpedientesTableroService. The
 * connection string and company come from _cs, and the central database name comes from
 * configuration. Both actions treat a missing result source as the module being unavailable and
 * answer 503 through SinTabla. Unexpected exceptions are logged and answered with a generic 500.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

[Route("api/rrhh/expedientes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Alta", "Empleados.Expedientes")]
[RequierePersonal]
public class ExpedientesTableroController : ControllerBase
{
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    private readonly IPersonalConnectionAccessor _cs;
    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
    private readonly ILogger<ExpedientesTableroController> _log;

    public ExpedientesTableroController(
        IPersonalConnectionAccessor cs,
        Microsoft.Extensions.Configuration.IConfiguration config,
        ILogger<ExpedientesTableroController> log)
    {
        _cs = cs;
        _config = config;
        _log = log;
    }

    /// <summary>
    /// Computed anew from _config on every access rather than cached.
    /// </summary>
    private string Central => _config.GetConnectionString("conSeguridad") ?? "";

    [HttpGet("tablero")]
    public async Task<IActionResult> Tablero()
    {
        try
        {
            var row = await Servicios.ExpedientesTableroService.TableroAsync(_cs.GetConexionIBC(), Central, _cs.Empresa, DateTime.Today, _log);
            // A null panel row means the module is unavailable, not that the data is empty, so it
            // gives 503.
            return row is null ? SinTabla() : Ok(row);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "ExpedientesTableroController.Tablero: error al obtener el tablero.");
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError });
        }
    }

    [HttpGet("{id:int}/ficha")]
    public async Task<IActionResult> Ficha(int id)
    {
        // The route constraint accepts any int, including zero and negatives, so those are
        // rejected as 404 before any database work.
        if (id <= 0) return NotFound(new { mensaje = "Expediente no encontrado." });
        try
        {
            var (existe, fila) = await Servicios.ExpedientesTableroService.FichaAsync(_cs.GetConexionIBC(), Central, _cs.Empresa, id, _log);
            // existe false is answered as unavailable (503) before fila is looked at. existe true
            // with a null fila, such as an id not on file, gives 404.
            if (!existe) return SinTabla();
            return fila is null ? NotFound(new { mensaje = "Expediente no encontrado." }) : Ok(fila);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "ExpedientesTableroController.Ficha: error al obtener la ficha (empleado {Id})", id);
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = MsgError });
        }
    }

    /// <summary>
    /// Shared by both actions so the unavailable response has one status and message.
    /// </summary>
    private IActionResult SinTabla() =>
        StatusCode(StatusCodes.Status503ServiceUnavailable,
            new { mensaje = "El módulo aún no está disponible en este servidor." });
}
