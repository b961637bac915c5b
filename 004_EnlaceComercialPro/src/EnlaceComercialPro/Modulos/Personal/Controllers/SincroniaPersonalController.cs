/*
 * Serves the staff cross-check and the CONTALINK import, each opening its own SQL connection per
 * request. The GET path calls SincServicio.CruceAsync, then reshapes the rows into a summary of
 * counts, the source batch data and a projection of each row. The POST path takes rows the client
 * already parsed from the spreadsheet and hands them to SincServicio.ImportarContalinkAsync. Both
 * paths first check that the sync tables exist and answer 503 if not. Unexpected exceptions are
 * logged and answered with one fixed 500 message, so internal details never reach the caller.
 */
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Security;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// Vista de operación: cruza IMSS/CONTALINK/portal/CPQ por Clave.
/// </summary>
[ApiController]
[Route("api/rrhh/sincronia")]
[Authorize(Policy = RoleNames.Interno)]
[RequiresPermission(PermClaves.ModNomina, PermClaves.EmpExpedientes, PermClaves.EmpCentros)]
[RequierePersonal]
public class SincroniaPersonalController : ControllerBase
{
    private readonly IPersonalConnectionAccessor _cs;
    private readonly ILogger<SincroniaPersonalController> _log;
    /// <summary>
    /// The generic text returned with every 500 answer; the accented letter is written as a Unicode
    /// escape.
    /// </summary>
    private const string MsgError = "Ocurri" + "\u00F3" + " un error al procesar la solicitud.";
    private const string MsgSinTablas = "Falta instalar las tablas de Sincron\u00EDa.";

    public SincroniaPersonalController(IPersonalConnectionAccessor cs, ILogger<SincroniaPersonalController> log)
    {
        _cs = cs; _log = log;
    }

    private static Task<bool> TablasAsync(SqlConnection db) =>
        SincServicio.UsaTablasAsync(db);

    /// <summary>Cruce calculado: resumen, fuentes y filas.</summary>
    [HttpGet("")]
    public async Task<IActionResult> Estado()
    {
        try
        {
            // The await using disposes the connection on every exit from the try, including the
            // early 503 return.
            await using var db = new SqlConnection(_cs.GetConexionIBC());
            await db.OpenAsync();
            // The table check runs before any query, so a database without the sync tables gets a
            // clear 503 rather than a SQL exception reported as a 500.
            if (!await TablasAsync(db)) return StatusCode(503, new { error = MsgSinTablas });

            // The second tuple element is passed through unchanged as fuentes.
            var (filas, lote) = await SincServicio.CruceAsync(db);
            // Priorities are matched as exact strings, so a row with any other priority value
            // counts only in personas. For example, three rows with priorities Alta, Ok and Ok
            // give personas 3, alta 1 and ok 2. Trabajando counts a person once even if active in
            // both the portal and CONTALINK. The gap counts only consider portal-active rows, and
            // an empty Turno or Planta string counts as missing.
            return Ok(new
            {
                resumen = new
                {
                    personas = filas.Count,
                    ok = filas.Count(f => f.Prioridad == "Ok"),
                    alta = filas.Count(f => f.Prioridad == "Alta"),
                    media = filas.Count(f => f.Prioridad == "Media"),
                    baja = filas.Count(f => f.Prioridad == "Baja"),
                    trabajando = filas.Count(f => f.Portal == "Activo" || f.Contalink == "Activo"),
                    sinTurno = filas.Count(f => f.Portal == "Activo" && f.Turno.Length == 0),
                    sinDepto = filas.Count(f => f.Portal == "Activo" && string.IsNullOrEmpty(f.Departamento)),
                    sinCentro = filas.Count(f => f.Portal == "Activo" && f.Planta.Length == 0),
                },
                fuentes = lote,
                filas = filas.Select(f => new
                {
                    f.Clave,
                    f.ExpedienteId,
                    f.Nombre,
                    f.Nss,
                    f.Planta,
                    f.Portal,
                    f.Imss,
                    f.ImssFecha,
                    f.Contalink,
                    f.ContalinkDepto,
                    f.UltimoPago,
                    f.Sdi,
                    f.SalarioImss,
                    f.Turno,
                    f.Departamento,
                    f.CpqDepto,
                    f.CpqTurno,
                    f.Cpq,
                    f.Prioridad,
                    f.Hallazgos,
                }),
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Sincronización: error al cruzar.");
            return StatusCode(500, new { error = MsgError });
        }
    }

    /// <summary>
    /// Importa el Excel de empleados de CONTALINK; el cliente manda las filas leídas como JSON.
    /// </summary>
    [HttpPost("contalink")]
    [ValidateAntiForgeryToken]
    [RequestSizeLimit(20_000_000)]
    [EnableRateLimiting(RateLimitPolicies.HeavyOpPolicy)]
    public async Task<IActionResult> ImportarContalink([FromBody] JsonElement cuerpo)
    {
        // Arrays, null and scalar bodies are rejected here, before any connection is opened.
        if (cuerpo.ValueKind != JsonValueKind.Object) return BadRequest(new { error = "Envía el archivo leído desde el Excel (revisa que tenga el formato permitido)." });
        // An ArgumentException from the import becomes a 400 carrying its own message; any other
        // exception is logged and returns the fixed 500 message.
        try
        {
            await using var db = new SqlConnection(_cs.GetConexionIBC());
            await db.OpenAsync();
            if (!await TablasAsync(db)) return StatusCode(503, new { error = MsgSinTablas });
            // An unnamed user is passed as an empty string, together with the fixed tag "rrhh".
            var (nuevos, actualizados, ult) = await SincServicio.ImportarContalinkAsync(db, cuerpo, User.Identity?.Name ?? "", "rrhh");
            _log.LogInformation("Sincronía: Excel de CONTALINK importado por {U} ({N} nuevos, {A} actualizados).", User.Identity?.Name, nuevos, actualizados);
            // The count of new people is returned as empleados and the count of updated people as
            // recibos. A null last payroll date yields a null ultimaNomina.
            return Ok(new { ok = true, empleados = nuevos, recibos = actualizados, ultimaNomina = ult?.ToString("yyyy-MM-dd HH:mm"), mensaje = $"CONTALINK importado: {nuevos} personas nuevas, {actualizados} actualizadas. Ya se compara en el cruce." });
        }
        catch (ArgumentException ex) { return BadRequest(new { error = ex.Message }); }
        catch (Exception ex) { _log.LogError(ex, "Sincronía: error al importar CONTALINK."); return StatusCode(500, new { error = MsgError }); }
    }
}
