/*
 * Builds a report for internal staff on how employees and shifts from the CPQ payroll data line up
 * with the in-house shift links. EstadoTurnos opens one connection, runs the table check and then
 * the CPQ check, and after that loads the CPQ shift catalogue, the employees with their CPQ shift
 * and centre, and the existing links, all on that connection with no transaction. From these it
 * works out the linked employees, groups by centre and shift, and counts, and returns them as one
 * JSON object. Any exception is logged and answered with a 500.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using System.Data;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>
    /// Estado del puente de turnos con CPQ: catálogo de turnos, empleados ligados y sin ligar, empleados sin
    /// centro, bajas en CPQ y los grupos por centro y turno.
    /// </summary>
    [HttpGet("turnos/estado")]
    public async Task<IActionResult> EstadoTurnos()
    {
        try
        {
            // The using declaration disposes the connection when the method exits, on the early
            // returns and in the catch path as well.
            using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            if (!await HayCpqAsync(db, null)) return Ok(new { hayBritevex = false });

            var catalogo = await CatalogoTurnosCpqAsync(db, null);
            // ToDictionary throws on a repeated IdTurno, and the catch below then turns that into
            // a 500.
            var porId = catalogo.ToDictionary(x => x.IdTurno);
            var empleados = await EmpleadosTurnoCpqAsync(db, null);
            var existentes = await TurnosEnlaceAsync(db);
            // Only employees whose CPQ shift id appears in the catalogue count as linked. An
            // employee whose id is missing from the catalogue is neither linked nor counted in
            // sinLigar, which only looks for a null id.
            var ligados = empleados
                .Where(x => x.IdTurnoCpq.HasValue && porId.ContainsKey(x.IdTurnoCpq.Value))
                .ToList();

            // Linked employees without a centre are left out here. Example: three employees in
            // centre 2 on shift 5 and one on shift 7 give two groups, with 3 and 1 employees.
            var grupos = ligados
                .Where(x => x.CentroId.HasValue)
                .GroupBy(x => (x.CentroId!.Value, x.IdTurnoCpq!.Value))
                .Select(g =>
                {
                    // This lookup cannot miss, because the filter on linked employees already
                    // required the key to be in porId.
                    var turno = porId[g.Key.Item2];
                    // The link is matched on centre alone, so every group of the same centre
                    // reports the same first link.
                    var enlace = existentes.FirstOrDefault(t => t.CentroId == g.Key.Item1);
                    return new
                    {
                        centroId = g.Key.Item1,
                        centro = g.First().Centro,
                        idTurnoCpq = g.Key.Item2,
                        turnoCpq = turno.Nombre,
                        horas = turno.Horas,
                        entrada = turno.Entrada,
                        salida = turno.Salida,
                        empleados = g.Count(),
                        nombres = g.Select(x => x.Nombre),
                        enlace = enlace is null ? null : new { id = enlace.Id, nombre = enlace.Nombre },
                    };
                })
                .OrderBy(x => x.centro)
                .ThenBy(x => x.idTurnoCpq)
                .ToList();

            var turnosUsados = ligados.Select(x => x.IdTurnoCpq!.Value).Distinct().ToList();
            // Example: a catalogue of 4 shifts and 10 linked employees who are all on shift 1
            // gives true, and turnoUnico then carries the name of shift 1.
            var porOmision = catalogo.Count > 1 && ligados.Count >= 3 && turnosUsados.Count == 1;

            return Ok(new
            {
                hayBritevex = true,
                empresa = _personal.Nombre,
                catalogo = catalogo.Select(t => new
                {
                    id = t.IdTurno,
                    nombre = t.Nombre,
                    horas = t.Horas,
                    entrada = t.Entrada,
                    salida = t.Salida,
                    empleados = ligados.Count(x => x.IdTurnoCpq == t.IdTurno),
                }),
                activos = empleados.Count,
                ligados = ligados.Count,
                sinLigar = empleados.Where(x => !x.IdTurnoCpq.HasValue).Select(x => x.Nombre).Take(MaxNombres),
                sinLigarN = empleados.Count(x => !x.IdTurnoCpq.HasValue),
                sinCentro = ligados.Where(x => !x.CentroId.HasValue).Select(x => x.Nombre).Take(MaxNombres),
                sinCentroN = ligados.Count(x => !x.CentroId.HasValue),
                bajaEnCpq = ligados.Count(x =>
                {
                    // A null state is not counted as a leaver. Any other value is trimmed and
                    // compared case-insensitively against EstadosVigentesCpq, and counts as a
                    // leaver when none of those match.
                    if (x.EstadoCpq == null) return false;
                    var estado = x.EstadoCpq.Trim();
                    return !EstadosVigentesCpq.Any(v => string.Equals(estado, v, StringComparison.OrdinalIgnoreCase));
                }),
                porOmision,
                turnoUnico = porOmision ? NomTurnoCpq(porId[turnosUsados[0]].Nombre) : null,
                generales = existentes.Count(t => !t.CentroId.HasValue),
                grupos,
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia · /turnos/estado: error inesperado");
            return StatusCode(500, new { mensaje = "Error inesperado al consultar los turnos." });
        }
    }

    /// <summary>Turnos asignados a un centro.</summary>
    private static async Task<List<TurnoCentroRow>> TurnosDeCentroAsync(IDbConnection db, int centroId, IDbTransaction? tx)
        => await LeerTurnosCentroAsync(db, centroId, tx);
}
