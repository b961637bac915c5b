/*
 * Serves the shifts configured for a work center with headcount by department and by shift, and
 * works out each employee's effective schedule for a date. TurnosCentro opens one connection and
 * returns early unless the table check and center validation pass. It then loads the center name,
 * its shifts and its employees, and does all grouping and projection in memory. HorariosHoyAsync
 * loads every shift, the per-day rotation and the rest roster once for all given ids, then
 * resolves each employee's shift and lunch window from that data.
 */
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using EnlaceComercialPro;
using Microsoft.AspNetCore.Antiforgery;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // ===== Turnos configurados en un centro de trabajo =========================

    [HttpGet("turnos-centro/{centro:int}")]
    public async Task<IActionResult> TurnosCentro(int centro)
    {
        try
        {
            await using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            if (await CentroValidoAsync(db, centro) is { } bad) return bad;

            var nombre = await AsistenciaPermisos.EmpArea(db, centro, AsistenciaPermisos.PermisoNomina);
            var lista  = await TurnosDelCentroAsync(db, centro);
            var emps   = await AsistenciaPermisos.EmpleadosDeCentro(db, centro);

            // Employees without a shift are grouped under key 0, which is projected back to a null
            // turnoId. Departments sort by headcount descending, then by name.
            var porDepto = emps.GroupBy(e => DeptoDe(e.Departamento))
                               .Select(g => new
                               {
                                   departamento = g.Key,
                                   activos = g.Count(),
                                   porTurno = g.GroupBy(e => e.TurnoId ?? 0)
                                              .Select(t => new { turnoId = t.Key == 0 ? (int?)null : t.Key, n = t.Count() })
                                              .OrderByDescending(x => x.n).ToList()
                               })
                               .OrderByDescending(x => x.activos).ThenBy(x => x.departamento).ToList();

            // Times are formatted as hh:mm, and rotativo is true whenever Rotacion is anything but
            // 1.
            return Ok(new
            {
                centro = new { id = centro, nombre },
                turnos = lista.OrderBy(t => t.HoraEntrada).Select(t => new
                {
                    id = t.Id, nombre = t.Nombre,
                    entrada = t.HoraEntrada.ToString(@"hh\:mm"), salida = t.HoraSalida.ToString(@"hh\:mm"),
                    comida = t.ComidaMin, dias = t.Dias, fijo = t.Fijo, rotativo = (t.Rotacion ?? "1") != "1"
                }),
                deptos = porDepto,
                empleados = emps.Select(e => new { id = e.Id, nombre = e.Nombre, codigo = e.Codigo,
                                                    departamento = DeptoDe(e.Departamento), turnoId = e.TurnoId })
            });
        }
        catch (Exception ex)
        {
            // Any failure, including opening the connection, is logged and answered with a generic
            // 500.
            _log.LogError(ex, "Error al consultar turnos del centro de trabajo.");
            return StatusCode(500, new { mensaje = "No se pudo consultar los turnos del centro de trabajo." });
        }
    }

    /// <summary>Para cada empleado, el horario de la fecha dada (su rol de descanso si trabaja; si no, ninguno).</summary>
    static async Task<Dictionary<int, NomHora>> HorariosHoyAsync(SqlConnection db,
                                        System.Collections.Generic.IReadOnlyCollection<(int Id, int? TurnoId, int? CentroId)> emps,
                                        DateTime fecha)
    {
        var d = new Dictionary<int, NomHora>();
        // Empty input returns an empty dictionary without running any query.
        if (emps.Count == 0) return d;

        var ids     = emps.Select(x => x.Id).ToArray();
        var turnos  = await AsistenciaCalculo.CargarTurnosAsync(db);
        var rotTurn = await DescansosService.TurnoRotacionPorDiaAsync(db, ids, fecha, fecha, false);
        var rolDesc = await DescansosService.RolPorEmpleadoOEfectivoAsync(db, ids, fecha, fecha);

        foreach (var e in emps)
        {
            // The rotation data is consulted for this employee and date, with the assigned TurnoId
            // passed in. Only a positive id selects a shift from the loaded list.
            var tid = rotTurn.HasValue(e.Id, fecha, e.TurnoId);
            var t = tid is > 0 ? turnos.FirstOrDefault(x => x.Id == tid) : null;
            // Otherwise the center's earliest-starting shift is used. When the center has none,
            // the employee gets no entry.
            t ??= turnos.Where(z => z.CentroTrabajoId == e.CentroId).OrderBy(z => z.HoraEntrada).FirstOrDefault();
            // A null result after applying the rest roster and resolving for the date also leaves
            // the employee out of the dictionary.
            var tEf = DescansosService.ConRolDescanso(t, rolDesc, e.Id)?.EnFecha(fecha, turnos);

            if (tEf != null)
            {
                var ini = (int)tEf.HoraEntrada.TotalMinutes;
                var fin = (int)tEf.HoraSalida.TotalMinutes;
                // Overnight shifts wrap: entry 22:00 (1320) and exit 06:00 (360) give -960 + 1440
                // = 480 minutes.
                var jor = fin - ini; if (jor <= 0) jor += 24 * 60;
                var h = new NomHora { TurnoSal = tEf, TItemIni = ini, TItemFin = fin, Labora = tEf.Labora(fecha) };
                if (tEf.ComidaMin > 0 && tEf.ComidaMin < jor)
                {
                    // Lunch is centred in the working span and then rounded up to a whole hour.
                    // For 08:00–17:00 with 60 minutes: 480 + 480/2 = 720, which gives 12:00–13:00.
                    int ti = (int)(Math.Ceiling((ini + (jor - tEf.ComidaMin) / 2.0) / 60.0) * 60);
                    h.TComidaIni = ti; h.TComidaFin = ti + tEf.ComidaMin;
                }
                d[e.Id] = h;
            }
        }
        return d;
    }
}
