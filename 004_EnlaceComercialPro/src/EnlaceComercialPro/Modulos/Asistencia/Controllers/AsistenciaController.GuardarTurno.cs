/*
 * Saves work-shift definitions and lists an employee's shift history through Dapper-backed data
 * calls. Saving runs in two stages: request-only checks come first, then checks against stored
 * data. For a rotating shift, the hours, tolerance, meal break and days are copied from its first
 * member shift, not taken from the request. Every stored-data check runs before the single insert
 * or update, so a rejected request writes nothing.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using SynoBex.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    [HttpPost("turno-guardar")]
    public async Task<IActionResult> TurnoGuardar(TurnoDto d)
    {
        // A null result from Limpio is treated the same as a missing request body, and both return
        // the same message.
        var nombre = Limpio(d?.Nombre, 150);
        if (d is null || nombre is null)
            return BadRequest(new { mensaje = "Indica el nombre del turno." });

        // Ids of zero or less are dropped before counting, so [0, 3, 5] becomes [3, 5] and counts
        // as a valid two-shift rotation; repeated ids are kept and count toward the 2 to 6 limit.
        var rot = (d.Rotacion ?? []).Where(x => x > 0).ToList();
        var esRot = rot.Count > 0;
        if (esRot && (rot.Count < 2 || rot.Count > 6))
            return BadRequest(new { mensaje = "Un turno rotativo debe incluir entre 2 y 6 turnos fijos." });

        var ini = default(TimeSpan);
        var fin = default(TimeSpan);
        string diasNorm = "";
        var toleranciaMin = d.Tolerancia;
        var comidaMin = d.Comida;
        string? horasJson = null;
        DateTime? rotacionInicio = null;
        if (!esRot)
        {
            // Values up to exactly 24 hours are accepted, and an exit earlier than the entry is
            // not rejected here.
            if (!TimeSpan.TryParse(d.Entrada, out ini) || !TimeSpan.TryParse(d.Salida, out fin)
                || ini > TimeSpan.FromHours(24) || fin > TimeSpan.FromHours(24))
                return BadRequest(new { mensaje = "Indica un horario válido." });
            if (ini == fin)
                return BadRequest(new { mensaje = "La entrada y la salida no pueden ser la misma hora." });
            // Tolerance is capped at 120 minutes and the meal break at 240.
            if (d.Tolerancia < 0 || d.Tolerancia > 120 || d.Comida < 0 || d.Comida > 240)
                return BadRequest(new { mensaje = "La tolerancia y la comida deben ser minutos del 0 al 240." });

            // Días laborables del turno (M1..D7).
            diasNorm = (d.Dias ?? "").ToUpperInvariant();
            // Codes are a letter followed by a digit, written back to back such as "M1J3", with no
            // separators; an empty string also matches, so a fixed shift with no working days
            // passes.
            if (!System.Text.RegularExpressions.Regex.IsMatch(diasNorm, @"^(M[1-7]|X[1-7]|J[1-7]|V[1-7]|S[1-7]|D[1-7])*$")
                || diasNorm.Contains(","))
                return BadRequest(new { mensaje = "Los días válidos son M1..D7." });

            // Horario diferenciado por día (opcional).
            horasJson = NormalizarHorarioDias(d.HorarioDias, diasNorm, ini, fin, comidaMin, out var horasError);
            if (horasError is not null)
                return BadRequest(new { mensaje = horasError });
        }

        try
        {
            using var cn = Db();
            // usadoEn holds the rotations, other than this shift itself, whose comma-separated
            // list contains this id as a whole item; with id 4, "12,4" matches but "14" does not.
            List<(int Id, string Nombre, string? Rotacion, int? CentroId)> existentes =
                await AsistenciaDatos.TurnosListarAsync(cn);

            // Rotativos que ya incluyen este turno.
            var usadoEn = d.Id is int idExc && idExc > 0
                ? existentes.Where(x => x.Id != idExc && (x.Rotacion ?? "").Split(',').Contains(idExc.ToString())).ToList()
                : new List<(int Id, string Nombre, string? Rotacion, int? CentroId)>();

            // A rotating shift needs a centre and a start date, and it cannot itself be a member
            // of another rotation.
            if (esRot)
            {
                if (d.CentroId is not int cid || cid <= 0)
                    return BadRequest(new { mensaje = "El turno debe pertenecer a un centro de trabajo." });

                if (d.RotacionInicio is not DateTime rotIni)
                    return BadRequest(new { mensaje = "Indica el primer día del ciclo rotativo." });

                if (usadoEn.Count > 0)
                    return BadRequest(new { mensaje = $"El rotativo «{usadoEn[0].Nombre}» usa este turno; un rotativo no puede contener rotativos." });

                var inicio = rotIni.Date;
                // The start date is moved back to the Monday of its week: a Wednesday gives (3 +
                // 6) % 7 = 2 days back, and a Sunday gives (0 + 6) % 7 = 6 days back.
                rotacionInicio = inicio.AddDays(-(((int)inicio.DayOfWeek + 6) % 7));

                var lista = await AsistenciaDatos.TurnosActivosPorIdsAsync(cn, rot.Distinct().ToList());

                // Every listed id is checked, repeats included, against the distinct set loaded
                // above.
                foreach (var id in rot)
                {
                    var x = lista.FirstOrDefault(t => t.Id == id);
                    if (x == null || !x.Activo)
                        return BadRequest(new { mensaje = "Un turno del rotativo está inactivo o no existe." });
                    // Comparing with d.Id stops a rotation from listing itself.
                    if (x.EsRotativo || x.Id == d.Id)
                        return BadRequest(new { mensaje = "Un rotativo no puede contenerse ni contener rotativos." });
                    if (x.CentroTrabajoId != d.CentroId)
                        return BadRequest(new { mensaje = $"«{x.Nombre}» no pertenece al mismo centro." });
                }

                // The first shift in the stored order sets the times, tolerance, meal break and
                // days; horasJson stays null for rotating shifts.
                var primerTurno = lista.First(x => x.Id == rot[0]);
                ini = primerTurno.HoraEntrada;
                fin = primerTurno.HoraSalida;
                toleranciaMin = primerTurno.ToleranciaMin;
                comidaMin = primerTurno.ComidaMin;
                diasNorm = primerTurno.Dias;
            }
            else if (usadoEn.Count > 0)
            {
                // A fixed shift used by a rotation must stay active and keep the same centre as
                // every such rotation, because the rotation check above requires all members to
                // share one centre.
                if (!d.Activo || usadoEn.Any(x => x.CentroId != d.CentroId))
                    return BadRequest(new { mensaje = $"El rotativo «{usadoEn[0].Nombre}» usa este turno; no puedes inactivarlo ni cambiarlo de centro." });
            }

            if (d.CentroId is int centroId && centroId > 0 &&
                !await AsistenciaDatos.CentroTrabajoExisteAsync(cn, centroId))
                return BadRequest(new { mensaje = "El centro de trabajo no existe." });

            // Only an existing shift that TurnoEsCentroDefaultAsync accepts may be saved without a
            // centre; a new shift always needs one.
            if (d.CentroId is not int cc || cc <= 0)
            {
                if (!(d.Id is int idCentro && idCentro > 0 &&
                      await AsistenciaDatos.TurnoEsCentroDefaultAsync(cn, idCentro)))
                    return BadRequest(new { mensaje = "El turno debe pertenecer a un centro de trabajo." });
            }
            else if (d.Id is int idConCentro && idConCentro > 0)
            {
                // When a centre is set, the save is blocked if any record using this shift lies
                // outside centre cc, and the message reports that count.
                var fuera = await AsistenciaDatos.TurnoTieneExpedientesFueraDeCentroAsync(cn, idConCentro, cc);
                if (fuera > 0)
                    return BadRequest(new { mensaje = $"{fuera} expediente(s) ya usan este turno y deben estar dentro de un centro." });
            }

            var centroFinal = d.CentroId is int cFin && cFin > 0 ? cFin : (int?)null;

            // Zero stands for "no centre" and "new shift" in this call.
            if (await AsistenciaDatos.TurnoNombreDuplicadoAsync(cn,
                    centroFinal ?? 0, nombre, d.Id ?? 0))
                return BadRequest(new { mensaje = $"Ya existe un turno «{nombre}» en este centro." });

            // Member ids are saved in order and joined by commas, so [3, 5] is stored as "3,5".
            var g = new TurnosDatos.TurnoGuardar(nombre, centroFinal,
                ini, fin, toleranciaMin, comidaMin, diasNorm, d.Activo, horasJson,
                esRot ? string.Join(",", rot) : null,
                rotacionInicio,
                Usuario);
            if (d.Id is int idGuardar && idGuardar > 0)
            {
                // A return value of zero from the update is taken to mean that the id did not
                // match any shift.
                if (await AsistenciaDatos.TurnoGuardarAsync(cn, idGuardar, g) == 0)
                    return NotFound(new { mensaje = "El turno no existe." });
            }
            else
            {
                await AsistenciaDatos.TurnoGuardarAsync(cn, g);
            }

            return Ok(new { ok = true, mensaje = "Turno guardado." });
        }
        catch (Exception ex)
        {
            // Every failure after the validation stage, including database errors, gets the same
            // generic 500 response; the details are only logged.
            _log.LogError(ex, "Error guardando turno");
            return StatusCode(500, new { mensaje = "No se pudo guardar el turno." });
        }
    }

    /// <summary>
    /// Returns an employee's shift-history rows, with dates already formatted as text for display.
    /// </summary>
    [HttpGet("historial")]
    public async Task<IActionResult> Historial([FromQuery] int expedienteId)
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // The scope check runs first, so an employee outside scope gets 403 instead of an
            // empty list.
            if (await FueraDeAlcanceAsync(cn, expedienteId))
                return Forbid();
            // When ConNominaAsync is false, the endpoint returns an empty array with status 200,
            // not an error.
            if (!await NominaDatos.ConNominaAsync(cn))
                return Ok(Array.Empty<object>());
            IEnumerable<(int Id, DateTime Desde, DateTime? Hasta, string? Turno, string? Entrada, string? Salida, string? Motivo, string? Usuario, DateTime Fecha)> registros =
                await AsistenciaDatos.HistorialEmpleadoAsync(cn, expedienteId);
            // hasta is null for an open-ended period, and horario is null when there is no shift;
            // otherwise it is the entry and exit joined by a single space.
            return Ok(registros.Select(x => new
            {
                id = x.Id,
                desde = x.Desde.ToString("yyyy-MM-dd"),
                hasta = x.Hasta?.ToString("yyyy-MM-dd"),
                turno = x.Turno,
                horario = x.Turno is null ? null : $"{x.Entrada} {x.Salida}",
                motivo = x.Motivo,
                usuario = x.Usuario,
                fecha = x.Fecha.ToString("dd/MM/yyyy HH:mm")
            }));
        }
        catch (Exception ex)
        {
            // The employee id is logged with the error, and the client gets only the generic
            // message.
            _log.LogError(ex, "Error cargando historial de asistencia {ExpedienteId}", expedienteId);
            return StatusCode(500, new { mensaje = "No se pudo cargar el historial." });
        }
    }
}
