/*
 * Takes a per-department shift plan for one work center and validates every shift and person
 * mapping before it touches the database, then either returns a preview or applies the plan inside
 * one transaction. Validation builds TurnoNuevo lists per department. DecidirTurnoNuevo then works
 * on a shared SimContext, which holds the center's existing shifts plus the planned new ones, and
 * resolves each shift to either an existing shift Id or a key for a shift to create. The apply
 * path rereads the center's shifts under a lock, creates the missing ones, rereads employees and
 * moves each one to the shift chosen for them, with unlisted employees falling back to their
 * department's first shift.
 */
using System.Data;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using TurnoNuevo = EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.NuevoTurnoDto;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        /// <summary>
        /// CentroId selects the work center and Desde is the effective date, today when null. When
        /// SoloRevisar is true the method returns the preview and writes nothing.
        /// </summary>
        public record TurnosDeptoPiezaDto(int CentroId, DateTime? Desde, string? Motivo, bool SoloRevisar, List<DeptoTurnosDto>? Deptos);

        /// <summary>
        /// Para un departamento: sus turnos nuevos del Excel (horarios exactos y ordenados)
        /// y quiénes caen en cada uno.
        /// </summary>
        public record DeptoTurnosPiezaDto(string Departamento, List<TurnoDeptoDto>? Turnos, List<PersonaTurnoDto>? Personas);

        /// <summary>
        /// Entrada and Salida are parsed by NominaRepo.ParseHora, and Comida is in minutes from 0
        /// to 90, defaulting to 30 when null. Dias goes through NormalizarDias, and a blank value
        /// means every day.
        /// </summary>
        public record TurnoDeptoPiezaDto(
            string? Nombre, string? Entrada, string? Salida, int? Comida, string? Dias);

        /// <summary>ExpedienteId es la PK del empleado (int). NO se usa la clave numérica del Excel.</summary>
        public record PersonaTurnoPiezaDto(int ExpedienteId, int Turno);

        /// <summary>Como POST /turnos, pero por centro: crea lo nuevo y cambia de turno al personal de cada departamento.</summary>
        /// <remarks>
        /// Los TurnoHorario de este centro que no lleguen no se borran (puede haber personal ligado).
        /// </remarks>
        [HttpPost("turnos-depto")]
        public async Task<IActionResult> TurnosDelDepartamento([FromBody] TurnosDeptoDto d)
        {
            if (d == null) return BadRequest(new { mensaje = "Datos" });

            // Departments with no name or no shifts are dropped, and case-insensitive duplicates
            // keep only their first occurrence. At most 200 departments are processed; the rest
            // are ignored without an error.
            var deptos = (d.Deptos ?? new List<DeptoTurnosDto>())
                .Where(x => !string.IsNullOrWhiteSpace(x.Departamento) && (x.Turnos?.Count ?? 0) > 0)
                .GroupBy(x => x.Departamento.Trim(), StringComparer.OrdinalIgnoreCase)
                .Select(g => g.First())
                .Take(200)
                .ToList();
            if (deptos.Count == 0) return BadRequest(new { mensaje = "Sin turnos" });

            // Only the date part is used, and the accepted range runs from today through today
            // plus 365 days, both ends included.
            var desde = (d.Desde ?? DateTime.Today).Date;
            if (desde < DateTime.Today) return BadRequest(new { mensaje = "No se puede reacomodar al personal en una fecha pasada." });
            if (desde > DateTime.Today.AddDays(365)) return BadRequest(new { mensaje = "Fecha efectiva fuera del rango permitido (hoy a 365 días)." });
            // A blank reason gets a default text, and a reason longer than 1000 characters is cut
            // to 1000.
            var motivo = (d.Motivo ?? "").Trim();
            if (motivo.Length == 0) motivo = "Acomodo por asistencia";
            if (motivo.Length > 1000) motivo = motivo[..1000];

            // --- Validación completa del Excel antes de tocar nada ---
            var porDepto = new List<(string Depto, List<TurnoNuevo> Turnos, Dictionary<int, int> PorExpId)>();
            foreach (var dto in deptos)
            {
                var depto = dto.Departamento.Trim();
                // Turnos cannot be null here because the filter above kept only departments with
                // at least one shift.
                if (dto.Turnos!.Count > 30)
                    return BadRequest(new { mensaje = $"{depto}: máximo 30 turnos." });

                var turnos = new List<TurnoNuevo>();
                for (int i = 0; i < dto.Turnos.Count; i++)
                {
                    var t = dto.Turnos[i];
                    var ctx = $"{depto} · turno {i + 1}";
                    // A parse failure returns 400 with the department and the 1-based shift
                    // position, for example "Ventas · turno 2".
                    var ent = NominaRepo.ParseHora(t.Entrada);
                    var sal = NominaRepo.ParseHora(t.Salida);
                    if (ent == null || sal == null)
                        return BadRequest(new { mensaje = ctx + ": horario inválido (debe ser HH:MM)." });
                    // Entry does not have to be earlier than exit, so an overnight shift such as
                    // 22:00–06:00 passes; only identical times are rejected.
                    if (ent == sal)
                        return BadRequest(new { mensaje = ctx + ": la entrada y la salida no pueden ser la misma hora." });
                    var comida = t.Comida ?? 30;
                    if (comida < 0 || comida > 90)
                        return BadRequest(new { mensaje = ctx + ": comida fuera de rango (0 a 90)." });
                    // A null from NormalizarDias is an error only when the text was not blank;
                    // blank text becomes "1111111".
                    var dias = NominaRepo.NormalizarDias(t.Dias)
                            ?? (string.IsNullOrWhiteSpace(t.Dias) ? "1111111" : null); // sin días: toda la semana
                    if (dias == null)
                        return BadRequest(new { mensaje = ctx + ": días inválidos." });
                    var nom = (t.Nombre ?? "").Trim();
                    // Names are truncated to 50 characters, and an empty name is stored as null,
                    // which later allows matching an existing shift by schedule alone.
                    if (nom.Length > 50) nom = nom[..50];
                    turnos.Add(new TurnoNuevo { Nombre = nom.Length == 0 ? null : nom,
                        Ent = ent.Value, Sal = sal.Value, Comida = comida, Dias = dias });
                }

                // ExpedienteId siempre válido; turno dentro del rango de su departamento.
                var porExpId = (dto.Personas ?? new List<PersonaTurnoDto>())
                    .Where(p => p.ExpedienteId > 0 && p.Turno >= 0 && p.Turno < turnos.Count)
                    .GroupBy(p => p.ExpedienteId)
                    .ToDictionary(g => g.Key, g => g.First().Turno);
                // Person rows with a non-positive Id, or with a shift index outside 0..Count-1,
                // are dropped without an error, and for a repeated ExpedienteId the first row
                // wins. For example, with 3 shifts a row with Turno 3 is dropped.
                porDepto.Add((depto, turnos, porExpId));
            }

            // Un mismo nombre no puede ser dos turnos distintos, aunque esté en departamentos diferentes.
            foreach (var h in porDepto.SelectMany(x => x.Turnos).Where(h => h.Nombre != null)
                                      .GroupBy(h => h.Nombre!.ToUpperInvariant()))
                if (h.Select(x => x.Clave).Distinct().Count() > 1)
                    return BadRequest(new { mensaje = $"El turno '{h.First().Nombre}' aparece con dos horarios distintos." });

            // sim is passed by ref to DecidirTurnoNuevo, so shifts planned for earlier departments
            // are visible to later ones and two departments can share one new shift.
            var sim = new SimContext(); // turnos del centro + turnos nuevos planeados
            try
            {
                using var conn = Db();
                await conn.OpenAsync();

                // Sin tabla de turnos, el módulo queda inutilizable: mejor avisar de inmediato.
                if (!await TablaAsync(conn)) return SinTabla();
                // CentroValidoAsync returns a ready response when the center is rejected and null
                // otherwise.
                var bloqueo = await CentroValidoAsync(conn, d.CentroId);
                if (bloqueo != null) return bloqueo;

                sim.delCentro = await TurnosDelCentroAsync(conn, d.CentroId);

                // nuevos maps a shift key to its name, its schedule and the departments using it,
                // and it starts empty on every request.
                sim.nuevos = new Dictionary<string, (string, TurnoNuevo, List<string>)>();
                sim.planeados = new HashSet<string>();
                var porDeptoDec = new List<(string Depto, List<(int? IdExistente, string? Clave, string? Nombre)> Ops, Dictionary<int, int> PorExpId)>();
                foreach (var (depto, turnos, porExpId) in porDepto)
                {
                    var ops = new List<(int?, string?, string?)>();
                    foreach (var t in turnos)
                    {
                        // A non-null result is an error message. Otherwise the code relies on
                        // eUsado being an existing shift, or on cUsada being a key already present
                        // in sim.nuevos.
                        var q = DecidirTurnoNuevo(t, depto, out var eUsado, out var cUsada, ref sim);
                        if (q != null)
                            return BadRequest(new { mensaje = $"{depto}: {q}" });
                        // ops keeps the Excel order, so the index in PersonaTurnoDto.Turno
                        // addresses the same shift here.
                        ops.Add(eUsado != null
                            ? (eUsado.Id, null, eUsado.Nombre)
                            : (null, cUsada, sim.nuevos[cUsada!].Item1));
                    }
                    porDeptoDec.Add((depto, ops, porExpId));
                }

                // Deptos del centro. Antes de escribir nada: si no existen, no se puede reacomodar a nadie.
                var dbDeptos = await NominaRepo.EmpleadosPorDeptoAsync(conn, d.CentroId);
                // Employees are grouped by the DeptoDe of their department text and matched
                // case-insensitively to the Excel name. A department with no match in the center
                // gets nobody moved.
                var porNombre = dbDeptos.GroupBy(e => DeptoDe(e.Departamento), StringComparer.OrdinalIgnoreCase)
                                        .ToDictionary(g => g.Key, g => g.ToList(), StringComparer.OrdinalIgnoreCase);

                // --- Sólo revisar: qué se crearía y cuántos cambiarían, sin escribir NADA ---
                if (d.SoloRevisar)
                {
                    int cambiarian = 0, yaEstan = 0;
                    var deptosPrev = new List<object>();
                    foreach (var (depto, ops, porExpId) in porDeptoDec)
                    {
                        var empsPrev = porNombre.TryGetValue(depto, out var ep) ? ep : new List<EmpDepto>();
                        var cuenta = new int[ops.Count];
                        foreach (var emp in empsPrev)
                        {
                            // Employees missing from Personas default to index 0, the first shift
                            // of their department.
                            var idx = porExpId.TryGetValue(emp.Id, out var ii) ? ii : 0;
                            cuenta[idx]++;
                            // A person counts as unchanged only when the target is an existing
                            // shift equal to their current one. Anyone headed to a planned new
                            // shift always counts as changing.
                            if (ops[idx].IdExistente != null && ops[idx].IdExistente == emp.TurnoId) yaEstan++; else cambiarian++;
                        }
                        deptosPrev.Add(new { departamento = depto, activos = empsPrev.Count,
                            turnos = ops.Select((o, i) => new { nombre = o.Nombre, nuevo = o.IdExistente == null, personas = cuenta[i] })
                        });
                    }
                    // turnosNuevos lists each planned shift once, even when several departments
                    // share it.
                    return Ok(new
                    {
                        ok = true,
                        cambian = cambiarian, iguales = yaEstan,
                        deptos = deptosPrev,
                        turnosNuevos = sim.nuevos.Values.Select(n => new { nombre = n.Item1, horario = n.Item2.Texto, comida = n.Item2.Comida, dias = n.Item2.Dias, departamentos = n.Item3 })
                    });
                }

                // Regla absoluta: nadie se mueve de turno si la asistencia de ese día ya está cerrada.
                var soloNuevos = await NominaRepo.SoloNuevosAsync(conn);
                // This is computed once, before the transaction; when it is true, every employee
                // whose shift differs is skipped instead of moved.
                var adCerrado = await CerradoEnRangoAsync(conn, desde, DateTime.Today, d.CentroId);

                int creados = 0, cambiados = 0, iguales = 0, saltados = 0;
                // All creations and moves share this transaction. The Conflict path rolls it back,
                // and an exception leaves it uncommitted when it is disposed.
                using var tx = conn.BeginTransaction();
                // The named lock, with a timeout argument of 10000, serializes concurrent runs
                // before the shifts are reread inside the transaction, so a shift created by
                // another run is reused instead of duplicated.
                await NominaRepo.BloqueoAsync(conn, tx, "AsistenciaTurnos", TimeoutBloqueoMs);

                // centro + nombre + horario EXACTO. Mismo horario en dos depas: un solo turno, compartido.
                sim.delCentro = await TurnosDelCentroAsync(conn, d.CentroId, tx);
                var mapa = new Dictionary<string, int>(); // clave del turno nuevo → Id del turno en BD
                foreach (var (clave, (nombre, t, _)) in sim.nuevos)
                {
                    // A match first needs the same name, a fixed shift and an identical schedule
                    // key. An unnamed shift may also reuse any fixed shift with the same schedule.
                    var ch = sim.delCentro.FirstOrDefault(x =>
                                string.Equals(x.Nombre, nombre, StringComparison.OrdinalIgnoreCase)
                                && x.Fijo && x.Clave == t.Clave)
                          ?? (t.Nombre == null ? sim.delCentro.FirstOrDefault(x => x.Fijo && x.Clave == t.Clave) : null);
                    if (ch != null)                       // ya existía → reusar
                    { mapa[clave] = ch.Id; continue; }

                    // The same name with a different schedule is a conflict, because existing
                    // shifts are never edited.
                    if (sim.delCentro.Any(x => string.Equals(x.Nombre, nombre, StringComparison.OrdinalIgnoreCase)))
                    {
                        tx.Rollback();
                        return Conflict(new { mensaje = $"Ya existe el turno '{nombre}' con otro horario en este centro. Ese turno no se modifica: renombra el turno del Excel." });
                    }

                    // The new Id is recorded so that ops entries that carry only a key can be
                    // resolved during assignment.
                    mapa[clave] = await CrearTurnoHorarioAsync(conn, tx, d.CentroId, nombre, t);
                    creados++;
                }

                // Employees are reread inside the transaction, and this grouping replaces the one
                // used for the preview.
                var dbDeptos2 = await NominaRepo.EmpleadosPorDeptoAsync(conn, d.CentroId, tx); // incluye los turnos recién creados
                porNombre = dbDeptos2.GroupBy(e => DeptoDe(e.Departamento), StringComparer.OrdinalIgnoreCase)
                                     .ToDictionary(g => g.Key, g => g.ToList(), StringComparer.OrdinalIgnoreCase);
                foreach (var (depto, ops, porExpId) in porDeptoDec)
                {
                    if (!porNombre.TryGetValue(depto, out var emps)) continue;
                    foreach (var emp in emps)
                    {
                        var idx = porExpId.TryGetValue(emp.Id, out var i) ? i : 0;
                        // An existing Id wins; otherwise the key stored in ops is looked up in
                        // mapa, which the loop above filled for every entry of sim.nuevos.
                        int nuevoTurnoId = ops[idx].IdExistente ?? mapa[ops[idx].Clave!];
                        if (emp.TurnoId == nuevoTurnoId) { iguales++; continue; }
                        // Checked only after the equality test, so people already on their target
                        // shift count as unchanged, not as skipped.
                        if (adCerrado) { saltados++; continue; }
                        // CambiarTurnoAsync gets the current shift, the hire date, the effective
                        // date, the reason and the soloNuevos setting; a false result is counted
                        // as unchanged.
                        if (await CambiarTurnoAsync(conn, tx, emp.Id, emp.TurnoId, emp.FechaIngreso, nuevoTurnoId, desde, motivo, soloNuevos))
                            cambiados++; else iguales++;
                    }
                }

                tx.Commit();
                _log.LogInformation("Departamentos acomodados. Usuario: {Usuario}, Centro: {C}, Creados: {Creados}, Cambiados: {Cam}, Desde: {Desde}",
                    this.Usuario, d.CentroId, creados, cambiados, desde);

                // The date is added to the message only when someone moves and the date is later
                // than today.
                var desdeTxt = cambiados > 0 && desde > DateTime.Today
                    ? $" desde el {desde:yyyy-MM-dd}"
                    : "";
                var msg = $"Listo: {creados} turno(s) creado(s), {cambiados} persona(s) cambian de turno" + desdeTxt + ". Los demás turnos y los días anteriores no se tocan.";
                if (iguales > 0) msg += $" {iguales} ya estaban en su turno.";
                if (saltados > 0) msg += $" {saltados} no cambian: la asistencia de ese periodo ya está cerrada.";

                // asignados repeats cambiados, and omitidosCerrada counts the people skipped
                // because attendance was closed.
                return Ok(new { ok = true, mensaje = msg, creados, asignados = cambiados, iguales, omitidosCerrada = saltados });
            }
            catch (Exception ex)
            {
                // Any exception returns a generic 500 response, and the details go only to the
                // log.
                _log.LogError(ex, "Error al acomodar turnos por departamento");
                return StatusCode(500, new { mensaje = "Error interno al acomodar los turnos." });
            }
        }
    }
}
