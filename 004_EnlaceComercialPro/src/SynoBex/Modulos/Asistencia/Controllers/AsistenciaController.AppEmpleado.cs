/*
 * Attendance endpoints for the mobile app, all read-only and called by the signed-in employee.
 * Each action opens its own connection and checks that the needed tables exist, so a missing table
 * yields an empty or "no table" reply instead of an error. Week queries resolve the employee's
 * record and centre first, because the centre's current date fixes which week is "current".
 * Results go back as anonymous JSON objects, and any exception is logged and answered with a 500
 * and a generic message.
 */
using SynoBex.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // =========================================================================
    // Endpoints para la app móvil
    // =========================================================================

    [HttpGet("centros", Name = "AsistenciaCentros")]
    public async Task<IActionResult> Centros(int id)
    {
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            // A database without the log table gets an empty array and status 200, not an error.
            if (!await AsistenciaCalculo.ExisteTablaAsync(db, "ASIST_BITACORA", null)) return Ok(Array.Empty<object>());
            // Only the five most recent changes for the given id are read; each tuple carries the
            // user first and the date second.
            var lista = await AsistenciaTurnosDatos.UltimosCambiosAsync(db, id, 5);
            return Ok(lista.Select(x => new { usuario = x.Item1, fecha = x.Item2 }));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al listar centros de asistencia", id);
            return StatusCode(500, new { mensaje = "Error al consultar asistencia." });
        }
    }

    /// <summary>Semana del empleado del banner (lun-dom)</summary>
    [HttpGet("mis-turnos", Name = "AsistenciaMisTurnos")]
    public async Task<IActionResult> MisTurnos([FromQuery] DateTime? fecha)
    {
        // Only requests with a positive app employee id continue; all others get the SoloApp
        // response.
        if (_empleadoApp <= 0) return SoloApp();
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();

            // A record id of 0 means no employee record was found, so the next line answers 404.
            var (idFicha, idCentro) = await AsistenciaCalculo.ResolverEmpleadoAsync(db, _empleadoApp);
            if (idFicha == 0) return NotFound(new { ok = false, mensaje = "No se encontró tu ficha de empleado." });
            // "Today" is taken from the employee's centre rather than the server clock, so the
            // current week follows the centre's date.
            var hoy = (await AsistenciaCalculo.HoyCentroAsync(db, idCentro)).Date;

            var lunesActual = hoy.ObtenerInicioSemana();
            // The requested week is clamped to the eight weeks before the current one. For
            // example, a date 20 weeks back moves to lunesMinimo, and a future date moves to
            // lunesActual.
            var lunesMinimo = lunesActual.AddDays(-56);
            var lunes = (fecha ?? hoy).ObtenerInicioSemana();
            if (lunes > lunesActual) lunes = lunesActual;
            if (lunes < lunesMinimo) lunes = lunesMinimo;

            // The calculation is limited to this employee, so the row may still be missing; the
            // output then carries null turn, centre and summary and an empty day list.
            var semana = await CalcularRangoAsync(db, lunes, lunes.AddDays(6), soloEmpleado: _empleadoApp);
            var fila = semana.Filas.FirstOrDefault(x => x.Id == _empleadoApp);
            return Ok(new
            {
                ok = true,
                lunes = semana.Lunes,
                domingo = semana.Domingo,
                anterior = lunes > lunesMinimo ? lunes.AddDays(-7).ToString("yyyy-MM-dd") : null,
                siguiente = lunes < lunesActual ? lunes.AddDays(7).ToString("yyyy-MM-dd") : null,
                turno = fila?.Turno,
                centro = fila?.Centro,
                resumen = fila == null ? null : new
                {
                    faltas = fila.Faltas, retardos = fila.Retardos, retardoMin = fila.RetardoMin,
                    heMin = fila.Dias.Sum(d => d.HeMin), hePendienteMin = fila.Dias.Sum(d => d.HePendienteMin),
                    descansos = fila.Dias.Count(d => d.Codigo == "DL"),
                    porAclarar = fila.Dias.Count(d => d.Clase == "INC"),
                },
                dias = (fila?.Dias ?? new List<Celda>()).Select(c => new
                {
                    fecha = c.Fecha, codigo = c.Codigo, clase = c.Clase, texto = c.Texto,
                    entrada = c.Entrada, comida = c.Comida, regreso = c.Regreso, salida = c.Salida,
                    horas = c.Horas, heMin = c.HeMin, hePendienteMin = c.HePendienteMin
                })
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al calcular los turnos del empleado {Emp}", _empleadoApp);
            return StatusCode(500, new { ok = false, mensaje = "Error al consultar asistencia." });
        }
    }

    /// <summary>Solicitudes (justificantes) del empleado + catálogo de tipos para el modal "Pedir"</summary>
    [HttpGet("mis-solicitudes", Name = "AsistenciaMisSolicitudes")]
    public async Task<IActionResult> MisSolicitudes()
    {
        if (_empleadoApp <= 0) return SoloApp();
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            // The request list also needs the incident tables, so both checks must pass.
            if (!await TablaAsync(db) || !await TablasIncidenciasAsync(db)) return SinTabla();

            // The Dias value from this configuration is returned as diasOlvido.
            var tipos = await CfgManualAsync(db);
            // Requests are limited to the last 90 days, counted from the server's date rather than
            // the centre's.
            var lista = await EmpleadoAppDatos.SolicitudesAsync(db, _empleadoApp,
                Usuario, DateTime.Today.AddDays(-90));
            return Ok(new
            {
                ok = true,
                diasOlvido = tipos.Dias,
                maxPendientes = 8,
                tipos = TiposEmpleado.Select(k => new { clave = k, nombre = AsistenciaCalculo.TiposJustificante.GetValueOrDefault(k, k) }),
                solicitudes = lista.Select(x => new
                {
                    clase = x.Clase, id = x.Id,
                    tipo = x.Tipo,
                    tipoTxt = x.Clase == "JU" ? AsistenciaCalculo.TiposJustificante.GetValueOrDefault(x.Tipo, x.Tipo) : x.Tipo,
                    desde = x.Clase == "JU" ? x.Desde.ToString("yyyy-MM-dd") : x.Desde.ToString("yyyy-MM-dd"),
                    hasta = x.Hasta?.ToString("yyyy-MM-dd"),
                    estado = x.Estado, motivo = x.Motivo, nota = x.Nota, conDocumento = x.ConDocumento,
                    puedeCancelar = x.Clase == "JU" && x.Estado == "Pendiente" && string.Equals(x.SolicitadoPor, Usuario, StringComparison.OrdinalIgnoreCase)
                })
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al listar incidencias del empleado {Emp}", _empleadoApp);
            return StatusCode(500, new { ok = false, mensaje = "Error al consultar asistencia." });
        }
    }

    /// <summary>
    /// Uses the same readiness check as the incident data layer, with argument 1.
    /// </summary>
    private static async Task<bool> TablasIncidenciasAsync(SqlConnection db)
        => await AsistenciaIncidenciasDatos.TablasListasAsync(db, 1);
}
