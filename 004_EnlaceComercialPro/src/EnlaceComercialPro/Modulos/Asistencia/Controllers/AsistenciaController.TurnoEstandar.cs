/*
 * Applies one standard work shift to every employee returned by EmpleadosActivosAsync, inside a
 * single transaction that holds an application lock. After validating the zone, the shift settings
 * and the start date, it reads which workplaces have a closed period, then optionally moves
 * employees with no workplace to "MATRIZ". It then finds or creates one "TURNO ESTÁNDAR" per
 * workplace and assigns it to each employee. Finally it writes a log entry, commits, and returns
 * counters with a readable summary.
 */
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // POST /api/rrhh/asistencia/cambiar-turno: aplica el turno a todos los empleados
    // en UNA SOLA transacción y devuelve los contadores del resultado.
    public record TurnoEstandarPiezaDto(
        string? Zona,
        string? Entrada,
        string? Salida,
        int? Comida,
        int? Tolerancia,
        string? Dias,
        DateTime? Desde,
        bool Matriz);

    [HttpPost("cambiar-turno")]
    public async Task<IActionResult> CambiarTurnoEstandar([FromBody] TurnoEstandarDto d)
    {
        // Validaciones
        var zona = (d?.Zona ?? "").Trim().ToUpperInvariant();
        // Input is trimmed and upper-cased first, so " guardia " is accepted as GUARDIA; any other
        // value is rejected.
        if (zona != "GUARDIA" && zona != "MIXTA")
            return BadRequest(new { mensaje = "Zona inválida." });
        // Lote: `${(entrada).trim()}|${(salida).trim()}|${comida ?? 0}|${tolerancia ?? 10}|${(dias).trim()}`
        var lote = ($"{(d.Entrada ?? "").Trim()}|{(d.Salida ?? "").Trim()}|{d.Comida ?? 0}|{d.Tolerancia ?? 10}|{(d.Dias ?? "").Trim()}")
            .ToLote();
        if (lote is null) return BadRequest(new { mensaje = "Configuración de turno inválida." });
        var hoy = DateTime.Today;
        // A missing start date means today, and the time of day is dropped. Together with the next
        // two checks, the date must fall from today through today plus 365 days.
        var desde = (d.Desde ?? hoy).Date;
        if (desde < hoy) return BadRequest(new { mensaje = "La vigencia debe ser igual o posterior a hoy." });
        if (desde > hoy.AddDays(365)) return BadRequest(new { mensaje = "La vigencia no puede ser mayor a un año." });
        // The permission check runs before any database work, and only when the Matriz move is
        // requested.
        if (d.Matriz && !PuedeCentros()) return StatusCode(403, new { mensaje = "No tienes permiso para aplicar en todos los centros." });

        try
        {
            using var con = Db();
            await con.OpenAsync();
            if (!await TablaAsync(con)) return SinTabla();
            var conHistorial = await TieneHistorialTurnosAsync(con);
            var tieneNomina = await Cols.TablaExisteAsync(con, "RH_NOMINA", null);
            var tieneCargos = await Cols.TablaExisteAsync(con, "RH_TIEMPO_EXTRA_CARGOS", null);
            var tienNombreMedico = tieneCargos && await Cols.ColumnaExisteAsync(con, "RH_TIEMPO_EXTRA_CARGOS", "NOMBRE_MEDICO", null);

            // Estado de cerrados por centro (1 query por centro)
            var cerradoPorCentro = new Dictionary<int, bool>();
            // Closed-period flags are read once per workplace before the transaction opens. Null
            // ids are skipped here because employees without a workplace use the separate flag
            // read next.
            foreach (var c in (await IdsCentroAsync(con)).Where(x => x.HasValue))
                cerradoPorCentro[c!.Value] = await CerradoEnRangoAsync(con, desde, hoy, c);
            var cerradoSinCentro = await CerradoEnRangoAsync(con, desde, hoy, null);

            int centroCreado = 0, aMatriz = 0, turnosCreados = 0, asignados = 0;
            int omitidos = 0, sinCentro = 0;

            // The transaction starts only after the read-only checks. The named lock keeps
            // concurrent runs of this action from interleaving.
            using var tx = con.BeginTransaction();
            await AplicarBloqueoAsync(con, tx, "RRHH_CAMBIAR_TURNO", TimeoutBloqueoMs);

            var filas = await EmpleadosActivosAsync(con, tx);
            // This map is mutable because employees moved to Matriz are written back into it, and
            // the shift loop below then sees their new workplace.
            var centroPorEmpleado = filas.ToDictionary(x => x.Item1, x => x.Item2);

            // Empleados sin centro → Matriz (se crea el centro si no existe)
            if (d.Matriz && filas.Any(x => !x.Item2.HasValue))
            {
                var (idMatriz, _) = await CentroPorNombreAsync(con, "MATRIZ", tx);
                // An id of 0 means no active Matriz was found. It is created only if no inactive
                // one exists.
                if (idMatriz == 0)
                {
                    if (await CentroInactivoExisteAsync(con, "MATRIZ", tx))
                    {
                        // Rolls back explicitly so the lock and any work done so far are released
                        // before the error is returned.
                        tx.Rollback();
                        return BadRequest(new { mensaje = "El centro Matriz existe pero está inactivo." });
                    }
                    idMatriz = await CrearCentroAsync(con, "MATRIZ", Usuario, tx);
                    centroCreado = 1;
                }

                foreach (var (idEmpleado, _, _, fechaIngreso, fechaAsignacion) in filas.Where(x => !x.Item2.HasValue))
                {
                    if (cerradoSinCentro)
                    {
                        omitidos++;
                        continue;
                    }

                    // The hire date, else the assignment date, else today, is used for the charge
                    // and payroll records.
                    var fechaAlta = (fechaIngreso ?? fechaAsignacion ?? hoy).Date;
                    // When no row is updated, the employee keeps a null workplace and is later
                    // counted as sinCentro, not aMatriz.
                    if (await AsignarCentroAsync(con, idEmpleado, idMatriz, Usuario, tx) == 0)
                        continue;

                    if (tieneCargos)
                        await InsertarCargoAsync(con, idEmpleado, idMatriz, Usuario, "CAMBIO DE TURNO", fechaAlta, tienNombreMedico, tx);

                    if (tieneNomina && !await NominaExisteAsync(con, idEmpleado, tx))
                        await InsertarNominaAsync(con, idEmpleado, idMatriz, fechaAlta, "CAMBIO DE TURNO", Usuario, tx);

                    centroPorEmpleado[idEmpleado] = idMatriz;
                    aMatriz++;
                }
            }

            // Un turno por centro (se busca o se crea una sola vez)
            var turnoPorCentro = new Dictionary<int, int>();
            foreach (var (idEmpleado, _, _, fechaIngreso, _) in filas)
            {
                var idCentro = centroPorEmpleado[idEmpleado];
                if (!idCentro.HasValue)
                {
                    sinCentro++;
                    continue;
                }
                // A workplace missing from the map, such as a Matriz created in this run, is
                // treated as open.
                if (cerradoPorCentro.TryGetValue(idCentro.Value, out var cerrado) && cerrado)
                {
                    omitidos++;
                    continue;
                }

                // The shift is looked up or created once per workplace. An existing shift is
                // reused as is, and the new hours apply only when the shift is created.
                if (!turnoPorCentro.TryGetValue(idCentro.Value, out var idTurno))
                {
                    idTurno = await TurnoPorNombreAsync(con, idCentro.Value, "TURNO ESTÁNDAR", tx);
                    if (idTurno == 0)
                    {
                        idTurno = await CrearTurnoAsync(con, "TURNO ESTÁNDAR", idCentro.Value, lote.Ent, lote.Sal, lote.Tol, lote.Comida, lote.Dias, Usuario, tx);
                        turnosCreados++;
                    }
                    turnoPorCentro[idCentro.Value] = idTurno;
                }

                // An employee counts as assigned only when CambiarTurnoAsync returns true.
                if (await CambiarTurnoAsync(con, tx, idEmpleado, null, fechaIngreso, idTurno, desde,
                        "Cambio de turno " + (zona == "GUARDIA" ? "guardia" : "mixta") + " estándar", conHistorial))
                    asignados++;
            }

            // The log entry is part of the same transaction, so it is kept only if the commit
            // succeeds.
            await RegistrarBitacoraAsync(con, "CAMBIAR_TURNO_" + zona, lote.Texto, tx);
            tx.Commit();

            _log.LogInformation("CambiarTurnoEstandar {Zona} ({U}): centroCreado={C} aMatriz={M} turnosCreados={T} asignados={A}",
                zona, Usuario, centroCreado, aMatriz, turnosCreados, asignados);

            // For example, 3 moved, Matriz created, 2 shifts and 10 assignments from a future date
            // give "3 sin centro pasaron a Matriz (centro creado). 2 turnos creados, 10 asignados
            // desde el dd/MM/yyyy."
            var mensaje = aMatriz > 0
                ? $"{aMatriz} sin centro pasaron a Matriz{(centroCreado > 0 ? " (centro creado)" : "")}. "
                : "";
            mensaje += $"{turnosCreados} turnos creados, {asignados} asignados";
            if (asignados > 0 && desde > hoy) mensaje += $" desde el {desde:dd/MM/yyyy}";
            mensaje += ".";
            if (sinCentro > 0) mensaje += $" {sinCentro} sin centro (omitidos).";
            if (omitidos > 0) mensaje += $" {omitidos} omitidos por periodo cerrado.";
            // With no employees at all, this replaces the whole message.
            if (filas.Count == 0) mensaje = "No hay empleados para cambiar.";

            return Ok(new
            {
                ok = true,
                mensaje,
                centroCreado, aMatriz, turnosCreados, asignados, sinCentro, omitidos,
            });
        }
        catch (Exception ex)
        {
            // Any failure ends here. The uncommitted transaction is rolled back when it is
            // disposed, so nothing partial is kept.
            _log.LogError(ex, "CambiarTurnoEstandar falló");
            return StatusCode(500, new { mensaje = "No se pudo aplicar el turno." });
        }
    }
}
