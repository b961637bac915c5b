/*
 * Checks one employee's pending payroll receipts with the SAT service and reports the resulting
 * counts. Verificar opens a SQL connection and confirms the cloud plugin and SAT schema are
 * present. It then loads the employee's name and CURP and fetches up to Maximo unverified
 * receipts. These go, with a named HTTP client, to NominaDatos.VerificarRecibosSatAsync, after
 * which the stored results are counted per subject.
 */
using System.Net.Http;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

[Route("api/rrhh/expedientes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Expedientes")]
[RequierePersonal]
public class ExpedientesRecibosSatController : ControllerBase
{
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IHttpClientFactory _http;
    private readonly ILogger<ExpedientesRecibosSatController> _log;

    /// <summary>
    /// Caps the pending receipts sent in one request; any returned beyond the first 60 are not sent
    /// now.
    /// </summary>
    private const int Maximo = 60;

    public ExpedientesRecibosSatController(
        IPersonalConnectionAccessor cs,
        IHttpClientFactory http,
        ILogger<ExpedientesRecibosSatController> log)
    {
        _cs = cs;
        _http = http;
        _log = log;
    }

    // POST /api/rrhh/expedientes/{id}/recibos-nomina/verificar-sat
    // Por colaborador/empleado (no por lote).
    [HttpPost("{id:int}/recibos-nomina/verificar-sat")]
    [ValidateAntiForgeryToken]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Verificar(int id)
    {
        try
        {
            using var cn = new SqlConnection(_cs.GetConexionIBC());
            // Opening uses the request-aborted token, so a client disconnect cancels it, and the
            // exception becomes a logged 500 in the catch below.
            await cn.OpenAsync(HttpContext.RequestAborted);

            if (!await NominaDatos.PluginCloudDisponibleAsync(cn, NominaDatos.CloudPluginId.RecibosSat)
                || !await RecibosNominaDatos.EsquemaSatDisponibleAsync(cn))
                return StatusCode(StatusCodes.Status503ServiceUnavailable,
                    new { mensaje = "Tu licencia no incluye la verificación SAT de recibos (ICloudRecibosPlugin). Actualiza tu plan." });

            (string nombre, string curp) sujeto = await RecibosNominaDatos.DatosSujetoSatAsync(cn, id);
            // Only when both values are null is the record treated as missing (404); one null
            // value still counts as found.
            if (sujeto.nombre is null && sujeto.curp is null)
                return NotFound(new { mensaje = "Expediente no encontrado." });
            // A record whose name and CURP are both empty or whitespace, such as nombre "" and
            // curp null, returns zero counts without calling the SAT.
            if (string.IsNullOrWhiteSpace(sujeto.nombre) && string.IsNullOrWhiteSpace(sujeto.curp))
                return Ok(new { verificados = 0, pendientes = 0 });

            var pendientes = (await RecibosNominaDatos.PorVerificarAsync<NominaRecibosSatMonitor.GrupoEmp>(cn, sujeto.curp, null, Maximo)).ToList();
            using var http = _http.CreateClient("SatRecibos");
            // Each SAT request through this client waits at most 20 seconds.
            http.Timeout = TimeSpan.FromSeconds(20);

            int validosSesion = 0;
            if (pendientes.Count > 0)
                validosSesion = await NominaDatos.VerificarRecibosSatAsync(cn, http, pendientes, NominaDatos.OrigenVerificacionSat.Expediente, _log, HttpContext.RequestAborted);

            // Status codes 1 and 2 are counted after verification runs, for the whole subject
            // rather than only this batch.
            int validosCurp = await RecibosNominaDatos.ContarSatPorSujetoAsync(cn, sujeto.nombre, sujeto.curp, 1);
            int invalidosCurp = await RecibosNominaDatos.ContarSatPorSujetoAsync(cn, sujeto.nombre, sujeto.curp, 2);

            // Pending receipts with a zero result, such as 3 sent and 0 returned, give 502 instead
            // of counts; with nothing pending the counts are still returned.
            if (pendientes.Count > 0 && validosSesion == 0)
                return StatusCode(StatusCodes.Status502BadGateway, new { mensaje = "No se pudo contactar el servicio del SAT para verificar los recibos." });

            return Ok(new { verificados = validosSesion, pendientes = validosCurp, cancelados = invalidosCurp });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "ExpedientesRecibosSatController.Verificar: fallo al verificar recibos de nómina con el SAT.");
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Ocurrió un error al procesar la solicitud." });
        }
    }
}
