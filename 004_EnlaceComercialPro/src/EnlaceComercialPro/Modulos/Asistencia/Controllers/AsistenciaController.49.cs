/*
 * Checks a pasted block of schedule rows without writing anything. It loads every employee, the
 * caller's allowed centers and the shift catalog once, and builds lookup tables by code, by digit
 * key and by name. It then walks the lines and produces one result object per row. The first line
 * picks the mode: a tab-separated header with ENTRADA selects template mode, where each row's
 * schedule is matched to an existing shift of the employee's center or given a new code. Otherwise
 * matrix mode reads the last cell of each row as a shift name. A row failing any check gets an
 * error entry and processing continues.
 */
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // --------------------------------------------------------- turnos masivo (Excel)

    /// <summary>Lee turnos pegados desde Excel y resuelve, fila a fila, el empleado y el turno
    /// que le corresponde. Reporta el resultado por fila sin abortar el resto.</summary>
    public async Task<IActionResult> TurnosExcel([FromBody] TurnosExcelDto d)
    {
        // Blank lines are dropped before counting, so they never reach the row numbering below.
        // Take(5000) only bounds the work, because any count above 2501 is rejected anyway.
        var lineas = (d?.Texto ?? "").Replace("\r", "").Split('\n').Select(x => x.Trim())
            .Where(x => x.Length > 0).Take(5000).ToList();
        if (lineas.Count == 0) return BadRequest(new { mensaje = "No hay filas para procesar." });
        if (lineas.Count > 2501) return BadRequest(new { mensaje = "Máximo 2500 filas por carga." });

        try
        {
            // The connection lives until the end of the try block. Every lookup below runs on it
            // before any row is examined.
            using var cn = Db();
            await cn.OpenAsync();
            if (!await TablaAsync(cn)) return SinTabla();

            // Each lookup maps to a list rather than a single employee, so a key shared by several
            // employees surfaces later as an ambiguous-row error instead of a silent pick.
            var todos = await Lectura.EmpDesdeBdAsync(cn);
            var alcance = await AlcanceAsync(cn);                          // CT permitidos (null = todos)
            var turnosCat = await Lectura.TurnoDesdeAsync(cn, null);
            // Employees with a blank code are left out, so an empty code cell can never match
            // them.
            var byCode = todos.Where(x => !string.IsNullOrWhiteSpace(x.Codigo))
                              .GroupBy(x => CodXl(x.Codigo)).ToDictionary(g => g.Key, g => g.ToList());
            // Only employees whose Nss holds at least 18 digits are indexed, keyed by those digits
            // alone with every other character stripped.
            var byCurp = todos.Where(x => (x.Nss ?? "").Count(char.IsDigit) >= 18)
                              .GroupBy(x => new string(x.Nss.Where(char.IsDigit).ToArray()))
                              .ToDictionary(g => g.Key, g => g.ToList());
            var byName = todos.GroupBy(x => NormXl(x.Nombre)).ToDictionary(g => g.Key, g => g.ToList());

            // Shared by all rows of the request: the first row that reaches the duplicate check
            // claims the employee, and any later row for the same employee is rejected.
            var aplicadasSet = new HashSet<int>();
            // Despite the name, this collects every row's outcome, including successful "asignado"
            // and "sin cambio" entries.
            var errores = new List<object>();

            // --- modo PLANTILLA: cabecera con entrada/salida y UNA fila por trabajador.
            var cab = lineas[0].Split('\t').Select(NormXl).ToList();
            int iEnt = cab.IndexOf("ENTRADA");
            // Both conditions are needed: a comma-separated first line, or a tab-separated one
            // without ENTRADA, falls through to matrix mode.
            bool simple = lineas[0].Contains('\t') && iEnt >= 0;
            if (simple)
            {
                // Las cabeceras varian (“Codigo empleado”, “CODIGO TRABAJADOR”...), asi que se acepta
                // cualquiera.
                int iCod = cab.FindIndex(x => x.StartsWith("CODIGO") || x == "CLAVE" || x.StartsWith("CÓDIGO") || x == "NUMERO");
                int iNom = cab.IndexOf("NOMBRE");
                int iTurno = cab.FindIndex(x => x == "TURNO" || x == "NOMBRE TURNO");
                int iSal = cab.IndexOf("SALIDA");
                int iCom = cab.FindIndex(x => x.StartsWith("COMIDA"));
                int iDias = cab.FindIndex(x => x.StartsWith("DIAS"));
                // Either identifier column is enough, because each row tries the code first and
                // then the name.
                if (iCod < 0 && iNom < 0)
                    return BadRequest(new { mensaje = "La cabecera debe tener «código» o «nombre»." });
                if (iSal < 0) return BadRequest(new { mensaje = "La cabecera debe tener la columna «salida»." });

                // Los turnos de cada CT para resolver el horario a un turno existente o a uno nuevo.
                var turnosPorCt = (await Lectura.TurnoCentroAsync(cn))
                    .GroupBy(t => t.CentroTrabajoId!.Value)
                    .ToDictionary(g => g.Key, g => g.ToList());
                // Keyed by center, schedule key and optional upper-cased name, so later rows with
                // the same schedule in the same center reuse the code chosen for the first one.
                var codigosCreados = new Dictionary<string, string>();          // clave -> codigo del turno nuevo
                var clavesPorCt = new Dictionary<int, HashSet<string>>();       // CT -> codigos usados
                int ignoradas = 0;

                for (int i = 1; i < lineas.Count; i++)
                {
                    var c = lineas[i].Split('\t').Select(x => x.Trim()).ToList();
                    // Returns an empty string for a missing column (index -1) or a short row, so
                    // absent cells behave like blank ones.
                    string D(int j) => j >= 0 && j < c.Count ? c[j] : "";
                    string txtTurno = D(iTurno), txtEnt = D(iEnt), txtSal = D(iSal);
                    string txtComida = D(iCom), txtDias = D(iDias);
                    // Shift name, entry and exit are all empty here, so the row is counted but
                    // produces no result entry.
                    if (txtTurno.Length == 0 && txtEnt.Length == 0 && txtSal.Length == 0) { ignoradas++; continue; } // fila de relleno
                    var txt = string.Join(' ', c.Where(x => x.Length > 0));
                    if (txt.Length > 150) txt = txt[..150];
                    // One-based spreadsheet row with the header as row 1, so i = 1 reports fila 2.
                    int lin = i + 1;
                    object Fila(string estado, string? error, EmpXl? quien, int? turnoId, string? turno, object? alta) =>
                        new { fila = lin, texto = txt, estado, error, empleadoId = quien?.Id, empleado = quien?.Nombre, turnoId, turno, nuevo = alta };

                    List<EmpXl>? emps = null;                        // null = sin coincidencia
                    // The code cell is tried before the name cell, and each value is looked up
                    // first as a code and then as a name. The first hit wins.
                    foreach (var q in new[] { D(iCod), D(iNom) }.Where(x => x.Length > 0))
                    {
                        if (byCode.TryGetValue(CodXl(q), out var x0)) { emps = x0; break; } // por código
                        if (byName.TryGetValue(NormXl(q), out var x1)) { emps = x1; break; }   // por nombre
                    }
                    if (emps == null) { errores.Add(Fila("error", "No corresponde a ningún empleado.", null, null, null, null)); continue; }
                    if (emps.Count > 1) { errores.Add(Fila("error", $"Coincide con {emps.Count} empleados (usa el código).", null, null, null, null)); continue; }
                    var empx = emps[0];

                    // When alcance is null, every center is allowed. Otherwise an employee with no
                    // center counts as out of scope.
                    if (alcance != null && (empx.CentroId == null || !alcance.Contains(empx.CentroId.Value)))
                    { errores.Add(Fila("error", "Empleado fuera de tu alcance (otro Subsecretario).", empx, null, null, null)); continue; }
                    if (!aplicadasSet.Add(empx.Id)) { errores.Add(Fila("error", "Empleado duplicado en el import.", empx, null, null, null)); continue; }
                    if (empx.CentroId == null) { errores.Add(Fila("error", "Empleado sin centro de trabajo.", empx, null, null, null)); continue; }

                    var turnosCt = turnosPorCt.TryGetValue(empx.CentroId.Value, out var tl) ? tl : new List<Modelos.TurnoCentroRow>();

                    // With no times given, txtTurno must be non-empty here because all-empty rows
                    // were skipped above.
                    if (txtEnt.Length == 0 && txtSal.Length == 0)
                    {
                        // Sin horario: se busca el turno por nombre en el centro del empleado.
                        var existente = turnosCt.FirstOrDefault(t => NormXl(t.Nombre) == NormXl(txtTurno));
                        if (existente == null)
                        {
                            // Separates a shift name unknown everywhere from one that exists only
                            // in other centers.
                            var sinTurno = !turnosCat.Any(t => NormXl(t.Nombre) == NormXl(txtTurno))
                                ? $"No existe el turno «{txtTurno}»; indica entrada y salida para crearlo."
                                : $"El turno «{txtTurno}» no existe en el centro «{empx.Centro}».";
                            errores.Add(Fila("error", sinTurno, empx, null, null, null));
                            continue;
                        }
                        errores.Add(Fila(empx.TurnoId == existente.Id ? "sin cambio" : "asignado", null, empx, existente.Id, $"{existente.Nombre} {existente.HoraEntrada:hh\\:mm}–{existente.HoraSalida:hh\\:mm}", null));
                        continue;
                    }

                    // A value such as "08:00" parses to 8 hours. Either failed parse stops the row
                    // and names the faulty field.
                    TimeSpan? hEnt = TimeSpan.TryParse(txtEnt, out var te) ? te : (TimeSpan?)null;
                    TimeSpan? hSal = TimeSpan.TryParse(txtSal, out var ts) ? ts : (TimeSpan?)null;
                    if (hEnt == null || hSal == null)
                    { errores.Add(Fila("error", $"Hora de {(hEnt == null ? "entrada" : "salida")} «{(hEnt == null ? txtEnt : txtSal)}» no válida.", empx, null, null, null)); continue; }
                    var hEnt2 = hEnt.Value; var hSal2 = hSal.Value;
                    // Only equal times are rejected, so an overnight pair such as 22:00 and 06:00
                    // passes this check.
                    if (hEnt2 == hSal2) { errores.Add(Fila("error", "La hora de entrada y la de salida son iguales.", empx, null, null, null)); continue; }
                    var previo = turnosCt.FirstOrDefault(t => NormXl(t.Nombre) == NormXl(txtTurno));
                    // A same-named shift already in the center supplies the default lunch minutes,
                    // otherwise 30. An explicit cell overrides it within 0 to 720.
                    int comida = previo?.ComidaMin ?? 30;
                    if (txtComida.Length > 0)
                    {
                        if (!int.TryParse(txtComida, out comida) || comida < 0 || comida > 720)
                        { errores.Add(Fila("error", $"Minutos de comida «{txtComida}» no válidos.", empx, null, null, null)); continue; }
                    }
                    // Norm.DiasUp returning null is treated as invalid input. Without a days cell,
                    // the same-named shift's days or all seven days are used.
                    var dias = txtDias.Length > 0 ? Norm.DiasUp(txtDias) : (previo?.Dias ?? "LUN,MAR,MIE,JUE,VIE,SAB,DOM");
                    if (dias == null) { errores.Add(Fila("error", $"Días de trabajo «{txtDias}» no válidos.", empx, null, null, null)); continue; }

                    var tc = new TurnoClave { Nombre = txtTurno.Length == 0 ? null : txtTurno, Ent = hEnt2, Sal = hSal2, Comida = comida, Dias = dias };
                    // Example: center 4 with a named shift gives "4|" + tc.Clave + "|" +
                    // upper-cased name. An unnamed schedule ends at tc.Clave.
                    var key = $"{empx.CentroId}|{tc.Clave}{(tc.Nombre == null ? "" : "|" + tc.Nombre.ToUpperInvariant())}";
                    var nuevo = new { nombre = (string?)null, entrada = $"{tc.Ent:hh\\:mm}", salida = $"{tc.Sal:hh\\:mm}", comida = tc.Comida, dias = tc.Dias };
                    // A key already seen in this request reuses its code without calling
                    // ResolverHorario again, and still reports the proposed new shift.
                    if (codigosCreados.TryGetValue(key, out var tdup))
                    { errores.Add(Fila("asignado", null, empx, null, $"{tdup} {tc.Texto}", nuevo with { nombre = tdup })); continue; }
                    // Upper-cased codes chosen so far for this center. The set is passed to
                    // ResolverHorario and grows after each new code.
                    if (!clavesPorCt.TryGetValue(empx.CentroId.Value, out var usadas)) clavesPorCt[empx.CentroId.Value] = usadas = new();
                    // The error text is checked first, then an existing matching shift. Only when
                    // both are absent is codigo used as a new shift.
                    var (hit, codigo, mal) = ResolverHorario(turnosCt, tc, usadas);
                    if (mal != null) { errores.Add(Fila("error", mal, empx, null, null, null)); continue; }
                    if (hit != null) { errores.Add(Fila(hit.Id == empx.TurnoId ? "sin cambio" : "asignado", null, empx, hit.Id, $"{hit.Nombre} {hit.HoraEntrada:hh\\:mm}–{hit.HoraSalida:hh\\:mm}", null)); continue; }
                    codigosCreados[key] = codigo; usadas.Add(codigo.ToUpperInvariant());
                    errores.Add(Fila("asignado", null, empx, null, $"{codigo} {tc.Texto}", nuevo with { nombre = codigo }));
                }
                // nuevos counts distinct new shift keys, and sinCambio carries the number of
                // filler rows skipped.
                return Ok(new { filas = errores, nuevos = codigosCreados.Count, sinCambio = ignoradas, plantilla = true });
            }

            // --- modo MATRIZ: una fila por trabajador y el nombre del turno en la ultima celda.
            for (int i = 0; i < lineas.Count; i++)
            {
                object FilaXl(string estado, string? error, EmpXl? quien, AsistenciaCalculo.Turno? t) =>
                    new { fila = i + 1, texto = lineas[i], estado, error, empleadoId = quien?.Id, empleado = quien?.Nombre, turnoId = t?.Id, turno = t?.Nombre };

                // Empty cells are dropped after splitting, so the shift name is the last non-empty
                // cell and every earlier cell is an identifier candidate.
                var celdas = (lineas[i].Contains('\t') ? lineas[i].Split('\t') : lineas[i].Split(';', ','))
                    .Select(x => x.Trim()).Where(x => x.Length > 0).ToList();
                string txtTurno = celdas.LastOrDefault() ?? "";
                var diasMarc = celdas.Take(Math.Max(0, celdas.Count - 1)).ToList();

                // Fila de títulos: se ignora en silencio.
                if (i == 0 && celdas.Count >= 2 && NormXl(txtTurno).Contains("TURNO")
                    && !turnosCat.Any(t => NormXl(t.Nombre) == NormXl(txtTurno)))
                    continue;
                if (celdas.Count < 2) { errores.Add(FilaXl("error", "La fila necesita el trabajador y el turno.", null, null)); continue; }

                List<EmpXl>? emps = null;
                // Each candidate is tried as a code, then as a digit key, then as a name. The
                // first cell that matches anything decides the row.
                foreach (var cand in diasMarc)
                {
                    var digitos = new string(cand.Where(char.IsDigit).ToArray());
                    if (byCode.TryGetValue(CodXl(cand), out var porCod)) { emps = porCod; break; }
                    // The digit key is tried only when the cell is nothing but digits apart from
                    // dashes and spaces. For example, 18 digits split by dashes qualify, while any
                    // letter makes the lengths differ.
                    if (digitos.Length >= 18 && digitos.Length == cand.Replace("-", "").Replace(" ", "").Length
                        && byCurp.TryGetValue(digitos, out var porCurp)) { emps = porCurp; break; }
                    if (byName.TryGetValue(NormXl(cand), out var porNombre)) { emps = porNombre; break; }
                }
                if (emps == null) { errores.Add(FilaXl("error", "No corresponde a ningún empleado.", null, null)); continue; }
                if (emps.Count > 1) { errores.Add(FilaXl("error", $"Coincide con {emps.Count} empleados (usa el código).", null, null)); continue; }
                var emp = emps[0];

                if (alcance != null && (emp.CentroId == null || !alcance.Contains(emp.CentroId.Value)))
                { errores.Add(FilaXl("error", "Empleado fuera de tu alcance (otro Subsecretario).", emp, null)); continue; }
                if (!aplicadasSet.Add(emp.Id)) { errores.Add(FilaXl("error", "Empleado duplicado en el import.", emp, null)); continue; }
                if (emp.CentroId == null) { errores.Add(FilaXl("error", "Empleado sin centro de trabajo.", emp, null)); continue; }

                var objetivo = NormXl(txtTurno);
                // The shift must belong to the employee's own center. The message below separates
                // a name found in other centers from one found nowhere.
                var turno = turnosCat.FirstOrDefault(x => x.CentroTrabajoId == emp.CentroId && NormXl(x.Nombre) == objetivo);

                if (turno == null)
                {
                    var mensaje = !turnosCat.Any(x => NormXl(x.Nombre) == objetivo)
                        ? $"No existe el turno «{txtTurno}»."
                        : $"El turno «{txtTurno}» no existe en el centro «{emp.Centro}».";
                    errores.Add(FilaXl("error", mensaje, emp, null));
                    continue;
                }

                errores.Add(FilaXl(emp.TurnoId == turno.Id ? "sin cambio" : "asignado", null, emp, turno));
            }
            // Matrix mode returns only the row results, with no counts or plantilla flag.
            return Ok(new { filas = errores });
        }
        catch (Exception e)
        {
            // Any exception discards the rows already evaluated and returns a generic 500 after
            // logging.
            _log.LogError(e, "Asistencia TurnosExcel");
            return StatusCode(500, new { mensaje = "No se pudo procesar." });
        }
    }
}
