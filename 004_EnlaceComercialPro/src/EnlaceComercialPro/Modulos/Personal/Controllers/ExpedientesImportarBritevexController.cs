/*
 * Reads the payroll employee list and the HR personnel files, then matches each employee first by
 * payroll code and then by a CURP or NSS that only one file holds. Each employee is sorted into
 * already present, to link, to create, or skipped as inactive. The GET runs this matching in
 * simulation and returns counts plus a preview of the departments and shift names still unplaced.
 * The POST opens one transaction, writes the links and new files, and validates the declared
 * shifts and the centre mode. It then runs OrganizarAsync, which syncs departments and assigns
 * centres and shifts in that same transaction before committing.
 */
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Shared;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// Importa a los expedientes de RH los empleados de la nómina de BriteVex:
/// liga por CURP o NSS a quien ya tiene expediente sin código, crea los que
/// faltan y, si se pide, organiza centros de trabajo y turnos de quienes
/// todavía no los tienen. El GET solo calcula el resumen, sin escribir.
/// </summary>
[Route("api/rrhh/expedientes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Expedientes")]
[RequierePersonal]
public class ExpedientesImportarBritevexController : ControllerBase
{
    /// <summary>
    /// Supplies the connection string and the name of the active company; each request opens its
    /// own connection from it.
    /// </summary>
    private readonly IPersonalConnectionAccessor _cs;
    private readonly Microsoft.Extensions.Logging.ILogger<ExpedientesImportarBritevexController> _log;

    public ExpedientesImportarBritevexController(IPersonalConnectionAccessor cs,
        Microsoft.Extensions.Logging.ILogger<ExpedientesImportarBritevexController> log)
    {
        _cs = cs;
        _log = log;
    }

    /// <summary>
    /// Name written to the audit fields of every link, insert and assignment; it falls back to
    /// "sistema" when the request identity has no name.
    /// </summary>
    private string Usuario => User.Identity?.Name ?? "sistema";

    /// <summary>
    /// Trims and cuts to max characters, and turns null or blank into null; for example "  ABC123 "
    /// with max 3 gives "ABC".
    /// </summary>
    private static string? T(string? s, int max)
        => string.IsNullOrWhiteSpace(s) ? null : s.Trim()[..Math.Min(s.Trim().Length, max)];

    /// <summary>
    /// Keeps only the digit characters, so "12-34 56" becomes "123456"; null becomes an empty
    /// string, which then fails every NSS length check.
    /// </summary>
    private static string Dig(string? s) => (s ?? "").Where(char.IsDigit).Aggregate("", (a, c) => a + c);
    /// <summary>
    /// A blank status counts as active, as does any trimmed status that starts with an uppercase A;
    /// a lowercase "a" does not match.
    /// </summary>
    private static bool ActivoCpq(string? estado) => string.IsNullOrWhiteSpace(estado) || estado.Trim().StartsWith("A");

    // =====================================================================
    // Resumen — pendientes SIN escribir
    // =====================================================================
    [HttpGet("importar-britevex")]
    public async Task<IActionResult> Resumen() => await Correr(new ImportarDto { IncluirBajas = false }, simular: true);

    // =====================================================================
    // Importar — crea y liga expedientes, y organiza centros y turnos
    // =====================================================================
    [HttpPost("importar-britevex")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Importar([FromBody] ImportarDto d) => await Correr(d ?? new ImportarDto(), simular: false);

    /// <summary>
    /// One shift row declared by the caller; ValidarTurnos turns it into a checked schedule keyed
    /// by its normalised name, which must equal the shift text that payroll shows for the employee.
    /// </summary>
    public sealed class TurnoHorarioDto
    {
        /// <summary>Como aparece en la columna «Turno» de BriteVex, usado para ligar.</summary>
        public string? Nombre { get; set; }
        /// <summary>HH:mm.</summary>
        public string? Entrada { get; set; }
        /// <summary>
        /// Same HH:mm format as Entrada; it must be given together with it or both left blank.
        /// </summary>
        public string? Salida { get; set; }
        /// <summary>Minutos; null ⇒ 60.</summary>
        public int? Comida { get; set; }
        /// <summary>«1111100» = Lun-Vie.</summary>
        public string? Dias { get; set; }
    }

    /// <summary>
    /// POST body; the GET always builds its own instance with IncluirBajas false, so its create
    /// count never includes inactive employees.
    /// </summary>
    public sealed class ImportarDto
    {
        /// <summary>Crear también expedientes de quienes están de baja en BriteVex (por defecto no).</summary>
        public bool IncluirBajas { get; set; }

        /// <summary>Equivale a <see cref="Centros"/> = «DEPARTAMENTO» cuando Centros no viene.</summary>
        public bool CrearCentros { get; set; }

        /// <summary>«MATRIZ»: un solo centro para todos los que no tienen; «DEPARTAMENTO»: un centro por departamento de BriteVex; vacío: no se tocan centros.</summary>
        public string? Centros { get; set; }

        /// <summary>Turnos a crear, declarados por RH (no se pueden deducir de un texto tipo «M1303»).</summary>
        public List<TurnoHorarioDto>? Turnos { get; set; }
    }

    /// <summary>
    /// Fields of a personnel file read by the organising steps; OrganizarAsync changes
    /// CentroTrabajoId, TurnoId and Departamento in memory as it writes, so later steps in the same
    /// call see the new values.
    /// </summary>
    internal sealed class ExpedienteLigado
    {
        public int Id { get; set; }
        public string? Codigo { get; set; }
        public int? CentroTrabajoId { get; set; }
        public int? TurnoId { get; set; }
        public string? Departamento { get; set; }
        public string? Estatus { get; set; }
        public DateTime? FechaIngreso { get; set; }
        public DateTime? FechaBaja { get; set; }
        public DateTime? FechaAlta { get; set; }
    }

    /// <summary>
    /// Counters filled by OrganizarAsync for the POST response and the log; SinCentro and SinTurno
    /// count only files whose status is ACTIVO.
    /// </summary>
    private sealed class ResultadoOrganizar
    {
        public int CentrosCreados;
        public int AsignadosCentro;
        public int TurnosCreados;
        public int AsignadosTurno;
        public int SinCentro;
        public int SinTurno;
        public int DeptosActualizados;
    }

    /// <summary>Modos que escriben en el catálogo de centros o turnos: solo administradores, quien tiene el permiso de catálogo o el del módulo correspondiente.</summary>
    private bool Puede(string token)
    {
        // The role comes from the perm_role claim; a missing claim becomes an empty string, which
        // matches no admin role and falls through to the permission check.
        var r = User.FindFirst("perm_role")?.Value ?? "";
        if (r == Roles.Admin
            || r == Roles.AdminSistema
            || r == Roles.AdminEmpresa) return true;
        // The catalogue permission alone is enough; otherwise the module token passed in must be
        // present, for example "Empleados.TrabajadoresSitios" for centres.
        var perms = User.PermisosArbol();
        return perms.Contains(Permisos.Catalogo) || perms.Contains(token);
    }

    /// <summary>
    /// Normalises a department to its trimmed text, or null when empty, so a blank department never
    /// becomes a group or a centre name.
    /// </summary>
    private static string? Depto(string? s)
    {
        s = (s ?? "").Trim();
        return s == "" ? null : s;
    }

    /// <summary>Nombre del turno tal como aparece en la columna «Turno» de BriteVex; es la llave con la que se liga al empleado. Truncado a 40.</summary>
    private static string? NomTurno(string? s)
    {
        // Payroll values starting with "SIN ", such as "SIN TURNO", count as no shift; a
        // 45-character name keeps only its first 40 characters, and that cut name is the key used
        // everywhere.
        s = (s ?? "").Trim();
        if (s == "" || s.StartsWith("SIN ")) return null;
        return s.Length > 40 ? s[..40] : s;
    }

    // Comprueba si existe una tabla del esquema Plantillas.
    private static Task<bool> ExisteTablaAsync(System.Data.IDbConnection db, string tabla, System.Data.IDbTransaction? tx = null)
        => NominaBritevexDatos.ExisteTablaAsync(db, $"Plantillas.{tabla}", tx);

    /// <summary>
    /// Read-only preview for the GET, built without a transaction. It selects the people
    /// OrganizarAsync would consider: codes about to be created plus files already coded but
    /// lacking a centre or shift. It returns counts grouped by department and shift name.
    /// </summary>
    private async Task<object> PlanOrganizarAsync(SqlConnection db, List<EmpleadoNominaCpq> emps, IEnumerable<string> codigosNuevos)
    {
        // Missing tables are tolerated: without CentrosTrabajo the centre list is empty and
        // puedeCentros is false.
        var hayCentros = await ExisteTablaAsync(db, "CentrosTrabajo");
        var hayTurnos = await ExisteTablaAsync(db, "Turnos");
        var centros = hayCentros ? (await ExpedientesDatos.CentrosAsync(db, null)).ToList() : new List<(int, string)>();
        var ligados = (await ExpedientesDatos.LigadosResumenAsync<ExpedienteLigado>(db)).ToList();

        // First employee per payroll code, compared case-insensitively, so a code repeated in
        // payroll does not make ToDictionary throw.
        var porCodEmp = emps.GroupBy(e => e.Codigo, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);
        var porCod = ligados.Where(x => !string.IsNullOrWhiteSpace(x.Codigo))
            .GroupBy(x => x.Codigo!, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);
        // Codes the matching would create; their files do not exist yet, so they count as lacking
        // both centre and shift.
        var nuevos = new HashSet<string>(codigosNuevos, StringComparer.OrdinalIgnoreCase);

        // Quien se va a crear o ya está en RH sin centro.
        var sinCentro = emps.Where(e => nuevos.Contains(e.Codigo)
            || (porCod.TryGetValue(e.Codigo, out var l) && l.CentroTrabajoId == null)).ToList();
        // Case-insensitive, so a department "Ventas" counts as an existing centre named "VENTAS".
        var nombresCentros = new HashSet<string>(centros.Select(c => c.Item2), StringComparer.OrdinalIgnoreCase);

        // Groups unplaced employees by department and flags whether a centre of that name exists,
        // which DEPARTAMENTO mode would reuse; largest group first, so 12 people in VENTAS and 3
        // in ALMACEN list VENTAS first.
        var departamentos = sinCentro
            .Select(e => Depto(e.Departamento)).Where(n => n != null)
            .GroupBy(n => n!, StringComparer.OrdinalIgnoreCase)
            .Select(g => new { nombre = g.Key, empleados = g.Count(), existe = nombresCentros.Contains(g.Key) })
            .OrderByDescending(x => x.empleados).ToList();

        // Same selection keyed on a missing TurnoId instead of a missing centre; these are the
        // names the caller must declare in Turnos for them to be assigned.
        var turnos = emps.Where(e => nuevos.Contains(e.Codigo)
                || (porCod.TryGetValue(e.Codigo, out var l) && l.TurnoId == null)).ToList()
            .Select(e => NomTurno(e.TurnoCpq)).Where(n => n != null)
            .GroupBy(n => n!, StringComparer.OrdinalIgnoreCase)
            .Select(g => new { nombre = g.Key, empleados = g.Count() })
            .OrderByDescending(x => x.empleados).ToList();

        // The puede flags combine table presence with the same permission tokens that
        // OrganizarAsync checks. deptosPorActualizar counts coded files whose stored department
        // differs from a non-blank payroll one. sugerir is true only when there are no centres at
        // all.
        return new
        {
            puedeCentros = hayCentros && Puede("Empleados.TrabajadoresSitios"),
            puedeTurnos = hayTurnos && Puede("Empleados.TrabajadoresTurnos"),
            hayMatriz = centros.Any(c => string.Equals(c.Item2, "MATRIZ", StringComparison.OrdinalIgnoreCase)),
            deptosConGente = emps.Where(e => ActivoCpq(e.Estado)).Select(e => Depto(e.Departamento)).Where(n => n != null)
                .Distinct(StringComparer.OrdinalIgnoreCase).Count(),
            deptosPorActualizar = ligados.Count(x => porCodEmp.TryGetValue(x.Codigo ?? "", out var emp)
                && Depto(emp.Departamento) is { } dep
                && !string.Equals(dep, (x.Departamento ?? "").Trim(), StringComparison.OrdinalIgnoreCase)),
            centrosExistentes = centros.Count,
            sinCentro = sinCentro.Count,
            sugerir = centros.Count == 0,
            departamentos,
            turnos,
            sinDepartamento = sinCentro.Count(e => Depto(e.Departamento) == null)
        };
    }

    /// <summary>
    /// Returns the first error message, or null with ok holding one schedule per shift name. Rows
    /// past the first 60 are never read, and a later row with the same name overwrites an earlier
    /// one.
    /// </summary>
    private static string? ValidarTurnos(List<TurnoHorarioDto>? lista, out Dictionary<string, (TimeSpan entrada, TimeSpan salida, int comida, string dias)> ok)
    {
        ok = new Dictionary<string, (TimeSpan, TimeSpan, int, string)>(StringComparer.OrdinalIgnoreCase);
        foreach (var t in (lista ?? new()).Take(60))
        {
            var nom = NomTurno(t.Nombre); if (nom == null) continue;         // fila sin nombre: se ignora
            var hayE = !string.IsNullOrWhiteSpace(t.Entrada);
            var hayS = !string.IsNullOrWhiteSpace(t.Salida);
            // Todo o nada: dejar el horario a medias confunde igual que inventar uno.
            if (!hayE && !hayS) continue;
            if (hayE != hayS) return $"El turno «{nom}» trae {(hayE ? "solo la entrada" : "solo la salida")}.";
            // Both times must parse with the hh:mm pattern. Exit may be earlier than entry, as in
            // 22:00 to 06:00; only equal times are rejected on the next line.
            if (!TimeSpan.TryParseExact(t.Entrada!.Trim(), "hh\\:mm", null, out var en) || !TimeSpan.TryParseExact(t.Salida!.Trim(), "hh\\:mm", null, out var sa))
                return $"El turno «{nom}» tiene horas que no son HH:mm.";
            if (en == sa) return $"El turno «{nom}» tiene la misma entrada y salida.";
            // A null meal break means 60 minutes; both 0 and 480 are accepted.
            var com = t.Comida ?? 60;
            if (com < 0 || com > 480) return $"El turno «{nom}» tiene una comida fuera de rango (0-480 minutos).";
            // Blank days default to "1111100"; any other value must be exactly seven characters of
            // 0 or 1, so "11111" is rejected.
            var dias = string.IsNullOrWhiteSpace(t.Dias) ? "1111100" : t.Dias.Trim().ToUpperInvariant();
            if (!DiasRx.IsMatch(dias)) return $"El turno «{nom}» tiene un patrón de días no reconocido (usa 7 dígitos 0/1).";
            ok[nom] = (en, sa, com, dias);
        }
        return null;
    }

    /// <summary>
    /// Runs on the caller's transaction after the links and inserts, so the files just created or
    /// linked are read back with their codes. Departments go first, then centres, then shifts,
    /// because a shift is given only to a file that has a centre, including one placed earlier in
    /// this same call.
    /// </summary>
    private async Task<ResultadoOrganizar> OrganizarAsync(SqlConnection db, System.Data.IDbTransaction tx, List<EmpleadoNominaCpq> emps, string modoCentros, Dictionary<string, (TimeSpan entrada, TimeSpan salida, int comida, string dias)> turnos)
    {
        var res = new ResultadoOrganizar();

        var hayCentros = await ExisteTablaAsync(db, "CentrosTrabajo", tx);
        var hayTurnos = await ExisteTablaAsync(db, "Turnos", tx);
        var hayAsigCentro = await ExisteTablaAsync(db, "AsignacionesCentro", tx);
        var hayHistCentro = await ExisteTablaAsync(db, "HistorialCentros", tx);
        var hayAsigTurno = await ExisteTablaAsync(db, "AsignacionesTurno", tx);
        // Passed to every history write; it is false when the history table itself is missing.
        var histConFecha = hayHistCentro && await ExpedientesDatos.HistorialCentrosConFechaAsync(db, tx);

        var porCodEmp = emps.GroupBy(e => e.Codigo, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);

        // Only files whose code appears in the current payroll list are touched; coded files of
        // people absent from payroll are left as they are.
        var ligados = (await ExpedientesDatos.LigadosAsync<ExpedienteLigado>(db, tx))
            .Where(x => x.Codigo != null && porCodEmp.ContainsKey(x.Codigo)).ToList();

        // El departamento del expediente sigue al de BriteVex.
        foreach (var exp in ligados)
        {
            // A blank payroll department never clears the stored one; the row count returned by
            // the update is added to DeptosActualizados.
            var dep = Depto(porCodEmp[exp.Codigo!].Departamento);
            if (dep == null || string.Equals(dep, exp.Departamento, StringComparison.OrdinalIgnoreCase)) continue;
            res.DeptosActualizados += await ExpedientesDatos.ActualizarDepartamentoAsync(db, tx, exp.Id, dep, Usuario);
            exp.Departamento = dep;
        }

        // «MATRIZ»: un solo centro para todos los que no tienen; solo se crea si el catálogo está vacío.
        if (modoCentros == "MATRIZ" && hayCentros && Puede("Empleados.TrabajadoresSitios") && ligados.Any(x => x.CentroTrabajoId == null))
        {
            // Reuses the existing MATRIZ centre; a null id becomes 0.
            var centroId = (await ExpedientesDatos.MatrizIdAsync(db, tx)).GetValueOrDefault();
            // A MATRIZ is created only when none exists and the catalogue is empty. With other
            // centres present but no MATRIZ, centroId stays 0 and nobody is assigned in this mode.
            if (centroId == 0 && await ExpedientesDatos.ContarCentrosAsync(db, tx) == 0)
            {
                // Employer registration for the new centre: the most frequent value among active
                // employees, cut to 20 characters and ignoring all-zero values. For example, three
                // "A1" and one "B2" give "A1"; it is null when no value qualifies.
                var regPat = emps.Where(e => ActivoCpq(e.Estado))
                    .Select(e => T(e.RegPat, 20))
                    .Where(v => v != null && v.Any(ch => ch != '0'))
                    .GroupBy(v => v)
                    .OrderByDescending(g => g.Count())
                    .Select(g => g.Key)
                    .FirstOrDefault();
                centroId = await ExpedientesDatos.CrearCentroAsync(db, tx, "MATRIZ", regPat, "Creado al importar desde BriteVex", Usuario);
                res.CentrosCreados++;
            }

            if (centroId > 0)
            {
                // Each unplaced file gets the centre on the file itself, plus a history row when
                // that table exists. It also gets an open assignment, but only if it has none yet;
                // that assignment starts at FechaLiga and is closed with FechaBajaLiga for files
                // in BAJA.
                foreach (var exp in ligados.Where(x => x.CentroTrabajoId == null))
                {
                    await ExpedientesDatos.AsignarCentroAsync(db, tx, exp.Id, centroId, Usuario);
                    if (hayHistCentro)
                        await ExpedientesDatos.RegistrarHistorialCentroAsync(db, tx, exp.Id, centroId, Usuario, "Asignado a la matriz al importar desde BriteVex", FechaLiga(exp), histConFecha);
                    if (hayAsigCentro && await ExpedientesDatos.ContarAsignacionesCentroAsync(db, tx, exp.Id) == 0)
                        await ExpedientesDatos.AbrirAsignacionCentroAsync(db, tx, exp.Id, centroId, FechaLiga(exp), FechaBajaLiga(exp), "Asignado a la matriz al importar desde BriteVex", Usuario);
                    // Set in memory so the shift step below treats this file as placed.
                    exp.CentroTrabajoId = centroId;
                    res.AsignadosCentro++;
                }
            }
        }

        // «DEPARTAMENTO»: un centro por departamento de BriteVex, reusando el que ya tenga ese nombre.
        if (modoCentros == "DEPARTAMENTO" && hayCentros && Puede("Empleados.TrabajadoresSitios"))
        {
            // Name-to-id map of existing centres, keeping the first id per case-insensitive name;
            // new centres are added to it, so each department creates at most one centre per call.
            var centros = (await ExpedientesDatos.CentrosAsync(db, tx))
                .GroupBy(c => c.Item2, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.First().Item1, StringComparer.OrdinalIgnoreCase);

            foreach (var exp in ligados.Where(x => x.CentroTrabajoId == null))
            {
                var dep = Depto(porCodEmp[exp.Codigo!].Departamento);
                // A file whose payroll department is blank stays without a centre and, if it is
                // ACTIVO, counts in SinCentro.
                if (dep == null) continue;
                if (!centros.TryGetValue(dep, out var centroId))
                {
                    // Employer registration for this department's centre is the most frequent
                    // value among all its employees, whatever their status; all-zero values are
                    // not filtered out here.
                    var regPat = emps.Where(e => string.Equals(Depto(e.Departamento), dep, StringComparison.OrdinalIgnoreCase))
                        .Select(e => T(e.RegPat, 20))
                        .Where(v => v != null)
                        .GroupBy(v => v)
                        .OrderByDescending(g => g.Count())
                        .Select(g => g.Key)
                        .FirstOrDefault();
                    centroId = await ExpedientesDatos.CrearCentroAsync(db, tx, dep, regPat, "Creado por departamento al importar desde BriteVex", Usuario);
                    centros[dep] = centroId;
                    res.CentrosCreados++;
                }

                await ExpedientesDatos.AsignarCentroAsync(db, tx, exp.Id, centroId, Usuario);
                if (hayHistCentro)
                    await ExpedientesDatos.RegistrarHistorialCentroAsync(db, tx, exp.Id, centroId, Usuario, "Asignado por departamento al importar desde BriteVex", FechaLiga(exp), histConFecha);
                if (hayAsigCentro && await ExpedientesDatos.ContarAsignacionesCentroAsync(db, tx, exp.Id) == 0)
                    await ExpedientesDatos.AbrirAsignacionCentroAsync(db, tx, exp.Id, centroId, FechaLiga(exp), FechaBajaLiga(exp), "Asignado por departamento al importar desde BriteVex", Usuario);
                exp.CentroTrabajoId = centroId;
                res.AsignadosCentro++;
            }
        }

        // Turnos declarados por RH: uno por centro y nombre; solo a quien ya tiene centro y aún no tiene turno.
        if (turnos.Count > 0 && hayTurnos && Puede("Empleados.TrabajadoresTurnos"))
        {
            // Caches shift ids per centre and name, such as "7|MATUTINO", so the lookup or
            // creation happens once per pair.
            var idsTurno = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            foreach (var exp in ligados.Where(x => x.TurnoId == null && x.CentroTrabajoId != null))
            {
                var nom = NomTurno(porCodEmp[exp.Codigo!].TurnoCpq);
                // Files whose payroll shift is not among the declared schedules are skipped and
                // keep TurnoId null.
                if (nom == null || !turnos.TryGetValue(nom, out var horario)) continue;
                var llave = $"{exp.CentroTrabajoId}|{nom}";
                if (!idsTurno.TryGetValue(llave, out var turnoId))
                {
                    // A result of 0 means no shift with this name exists in that centre, so one is
                    // created from the declared schedule.
                    turnoId = await ExpedientesDatos.BuscarTurnoAsync(db, tx, exp.CentroTrabajoId!.Value, nom);
                    if (turnoId == 0)
                    {
                        turnoId = await ExpedientesDatos.CrearTurnoAsync(db, tx, nom, exp.CentroTrabajoId!.Value, horario.entrada, horario.salida, horario.comida, horario.dias, Usuario);
                        res.TurnosCreados++;
                    }
                    idsTurno[llave] = turnoId;
                }

                await ExpedientesDatos.AsignarTurnoAsync(db, tx, exp.Id, turnoId, Usuario);
                // An open shift assignment is added only when the file has none, with the same
                // start and end dates used for centres.
                if (hayAsigTurno && await ExpedientesDatos.ContarAsignacionesTurnoAsync(db, tx, exp.Id) == 0)
                    await ExpedientesDatos.AbrirAsignacionTurnoAsync(db, tx, exp.Id, turnoId, FechaLiga(exp), FechaBajaLiga(exp), Usuario);
                exp.TurnoId = turnoId;
                res.AsignadosTurno++;
            }
        }

        // Counted after all steps, so files placed during this call are not included.
        res.SinCentro = ligados.Count(x => x.CentroTrabajoId == null && string.Equals(x.Estatus, "ACTIVO", StringComparison.OrdinalIgnoreCase));
        res.SinTurno = ligados.Count(x => x.TurnoId == null && string.Equals(x.Estatus, "ACTIVO", StringComparison.OrdinalIgnoreCase));
        return res;
    }

    /// <summary>
    /// Exactly seven 0 or 1 characters, anchored at both ends.
    /// </summary>
    private static readonly Regex DiasRx = new(@"^[0-1]{7}$");

    // Fecha con la que se liga cada expediente al centro y al turno: el ingreso
    // del expediente, si no el alta, y si no hay ninguna, hoy.
    internal static DateTime FechaLiga(ExpedienteLigado x)
        => (x.FechaIngreso ?? x.FechaAlta ?? DateTime.Today).Date;

    // Solo para bajas: la fecha de baja, nunca anterior a la fecha de liga.
    internal static DateTime? FechaBajaLiga(ExpedienteLigado x)
    {
        // A file not in BAJA gets no end date. A missing end date, or one earlier than the link
        // date, is replaced by the link date, so an assignment never ends before it starts.
        if (!string.Equals(x.Estatus, "BAJA", StringComparison.OrdinalIgnoreCase)) return null;
        return x.FechaBaja is { } baja && baja.Date >= FechaLiga(x) ? baja.Date : FechaLiga(x);
    }

    /// <summary>
    /// Shared by the GET and the POST. The matching runs the same way in both; simular decides
    /// whether it stops at the preview or goes on to write. It returns 400 when the company
    /// template has no personnel-file table.
    /// </summary>
    private async Task<IActionResult> Correr(ImportarDto d, bool simular)
    {
        try
        {
            using var db = new SqlConnection(_cs.GetConexionIBC());
            await db.OpenAsync();
            if (!await ExpedientesDatos.AplicaAsync(db)) return BadRequest(new { mensaje = "Este template no usa Plantillas.ExpedientesRH." });

            var emps = (await NominaBritevexDatos.EmpleadosAsync<EmpleadoNominaCpq>(db)).ToList();

            // Expedientes de RH: (Id, Codigo, Curp, Nss).
            var rh = (await ExpedientesDatos.IdentidadesAsync(db)).ToList();
            // Payroll code to file id; any file holding the code makes the employee count as
            // already present, whatever its CURP or NSS.
            var porCodigoRh = rh.Where(x => !string.IsNullOrWhiteSpace(x.Item2))
                .GroupBy(x => x.Item2.Trim(), StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.First().Item1, StringComparer.OrdinalIgnoreCase);
            // Solo CURP y NSS que no se repiten sirven para emparejar.
            var porCurp = rh.Where(x => (x.Item3 ?? "").Trim().Length == 18)
                .GroupBy(x => x.Item3.Trim().ToUpperInvariant())
                .Where(g => g.Count() == 1)
                .ToDictionary(g => g.Key, g => g.First());
            // NSS compared by digits only, so "123-456-789-01" and "12345678901" match; fewer than
            // 10 digits is never used.
            var porNss = rh.Where(x => Dig(x.Item4).Length >= 10)
                .GroupBy(x => Dig(x.Item4))
                .Where(g => g.Count() == 1)
                .ToDictionary(g => g.Key, g => g.First());

            var crear = 0;
            var ligar = 0;
            var yaEstaban = 0;
            var bajasOmitidas = 0;
            var porCrear = new List<EmpleadoNominaCpq>();
            var porLigar = new List<(int Id, string Codigo)>();
            foreach (var emp in emps)
            {
                // Case-insensitive code match, so "e001" finds a file coded "E001".
                if (porCodigoRh.ContainsKey(emp.Codigo)) { yaEstaban++; continue; }

                var curp = (emp.Curp ?? "").Trim().ToUpperInvariant();
                var nss = Dig(emp.Nss);
                (int, string, string, string)? encontrado = null;
                // CURP wins: NSS is tried only when the CURP is not 18 characters long or has no
                // unique match.
                if (curp.Length == 18 && porCurp.TryGetValue(curp, out var porC)) encontrado = porC;
                else if (nss.Length >= 10 && porNss.TryGetValue(nss, out var porN)) encontrado = porN;

                // A match without a code is queued to receive this payroll code. A match that
                // already holds another code counts as already present, so no duplicate file is
                // created.
                if (encontrado.HasValue && string.IsNullOrWhiteSpace(encontrado.Value.Item2))
                {
                    porLigar.Add((encontrado.Value.Item1, emp.Codigo));
                    ligar++;
                }
                else if (encontrado.HasValue)
                {
                    yaEstaban++;
                }
                else if (!ActivoCpq(emp.Estado) && !d.IncluirBajas)
                {
                    // Inactive employees without a match are skipped unless IncluirBajas is set;
                    // the GET reports them so the caller can see porCrearConBajas.
                    bajasOmitidas++;
                }
                else
                {
                    // No usable match: a new file will be built from the payroll row.
                    porCrear.Add(emp);
                    crear++;
                }
            }

            var activos = emps.Count(x => ActivoCpq(x.Estado));

            if (simular)
            {
                // Codes to create are passed so the preview treats them as lacking centre and
                // shift.
                var org = await PlanOrganizarAsync(db, emps, porCrear.Select(x => x.Codigo));
                return Ok(new
                {
                    ok = true,
                    empresa = _cs.Empresa,
                    enBritevex = emps.Count,
                    activos,
                    bajas = emps.Count - activos,
                    porCrear = crear,
                    porLigar = ligar,
                    yaEstaban,
                    bajasOmitidas,
                    porCrearConBajas = crear + bajasOmitidas,
                    org
                });
            }

            // Every write below shares this transaction. Each early return rolls back, and an
            // exception leaves the using block, which disposes the transaction uncommitted.
            using var tx = db.BeginTransaction();

            // A negative result ends the request with 409 before any link or insert is written.
            if (await NominaBritevexDatos.CorteLigarNominaAsync(db, tx, "ExpedientesImportarBritevex", 15000) < 0)
            {
                tx.Rollback();
                return Conflict(new { mensaje = "Ya paso el limite para organizar desde BriteVex. A partir de aqui, usa el expediente de cada persona." });
            }

            // Codes already held by some file, read inside the transaction; queued links and
            // inserts whose code is in this set are skipped.
            var yaCodigos = (await NominaBritevexDatos.CodigosNominaYaExistentesAsync(db, tx)).ToHashSet(StringComparer.OrdinalIgnoreCase);

            foreach (var (id, codigo) in porLigar)
            {
                if (yaCodigos.Contains(codigo)) continue;
                await ExpedientesDatos.LigarCodigoAsync(db, tx, id, codigo, Usuario);
            }

            // Counts inserts actually made, which can be lower than the create count from the
            // matching.
            var creados = 0;
            foreach (var emp in porCrear.Where(x => !yaCodigos.Contains(x.Codigo)))
            {
                await ExpedientesDatos.InsertarAsync(db, tx, ExpedientesDatos.DesdeBritevex(emp, _cs.Empresa, Usuario, "Importado de BriteVex"));
                creados++;
            }

            // Validated after the links and inserts; an error rolls those back too, so nothing is
            // saved.
            var error = ValidarTurnos(d.Turnos, out var turnos);
            if (error != null)
            {
                tx.Rollback();
                return BadRequest(new { mensaje = error });
            }

            // Centros takes precedence over CrearCentros. Centros null with CrearCentros true
            // gives DEPARTAMENTO, both empty give "" and no centre changes, and " matriz " gives
            // MATRIZ.
            var modo = (d.Centros ?? (d.CrearCentros ? "DEPARTAMENTO" : "")).Trim().ToUpperInvariant();
            if (modo != "" && modo != "MATRIZ" && modo != "DEPARTAMENTO")
            {
                tx.Rollback();
                return BadRequest(new { mensaje = "Modo de centros no reconocido." });
            }

            // Commit comes only after organising, so a failure there also undoes the links and new
            // files.
            var resultado = await OrganizarAsync(db, tx, emps, modo, turnos);
            tx.Commit();

            _log.LogInformation("Importar expedientes BriteVex: {Usuario} en {Empresa}. Creados {Creados}, ligados {Ligados}, ya estaban {YaEstaban}, centros creados {CentrosCreados}, asignados a centro {AsignadosCentro}, turnos creados {TurnosCreados}, asignados a turno {AsignadosTurno}",
                Usuario, _cs.Empresa, creados, porLigar.Count, yaEstaban, resultado.CentrosCreados, resultado.AsignadosCentro, resultado.TurnosCreados, resultado.AsignadosTurno);

            // Each organising part is added only when its count is above zero and starts with a
            // space, so it can follow the closing period of the main sentence.
            var parteDeptos = resultado.DeptosActualizados > 0 ? $" Departamento actualizado en {resultado.DeptosActualizados} expedientes." : "";
            var parteCentros = resultado.AsignadosCentro > 0
                ? $" {resultado.AsignadosCentro} asignados a centro" + (resultado.CentrosCreados > 0 ? $" ({resultado.CentrosCreados} centros creados)" : "") + "."
                : "";
            var parteTurnos = resultado.AsignadosTurno > 0
                ? $" {resultado.AsignadosTurno} asignados a turno" + (resultado.TurnosCreados > 0 ? $" ({resultado.TurnosCreados} turnos creados)" : "") + "."
                : "";
            var parteOrganizar = parteDeptos + parteCentros + parteTurnos;

            var parteCreados = $"Se crearon {creados} expedientes";
            var parteLigados = porLigar.Count > 0 ? $", {porLigar.Count} ligados por CURP/NSS" : "";
            var parteYaEstaban = yaEstaban > 0 ? $", {yaEstaban} ya estaban" : "";
            // The main sentence always ends with a period, whether or not skipped inactive
            // employees are mentioned.
            var parteBajas = bajasOmitidas > 0 ? $" y se omitieron {bajasOmitidas} bajas." : ".";

            return Ok(new
            {
                ok = true,
                creados,
                ligados = porLigar.Count,
                yaEstaban,
                bajasOmitidas,
                centrosCreados = resultado.CentrosCreados,
                asignadosCentro = resultado.AsignadosCentro,
                turnosCreados = resultado.TurnosCreados,
                asignadosTurno = resultado.AsignadosTurno,
                sinCentro = resultado.SinCentro,
                sinTurno = resultado.SinTurno,
                mensaje = string.Concat(parteCreados, parteLigados, parteYaEstaban, parteBajas, parteOrganizar)
            });
        }
        catch (Exception ex)
        {
            // Any failure, including a SQL error inside the transaction, is logged with its
            // exception and answered with 503 and a fixed message.
            _log.LogError(ex, "Importar expedientes BriteVex: fallo en la importacion");
            return StatusCode(StatusCodes.Status503ServiceUnavailable, new { mensaje = "No hay conexión con la empresa activa. Es probable que necesite inicar sesión." });
        }
    }
}
