/*
 * Serves the HR attendance boards (weekly, fortnightly, daily, monthly and per-week cards) and the
 * helpers that record work-cycle entries. Each board works out its period from the requested date
 * or today and reads the scheme pair from EsquemasLabConf. It calculates a list of days per
 * employee with AsistenciaCalculo, folds those days into one EmpAcum per employee, runs
 * InyectarAfectadosAsync on the same accumulators and shapes the result as JSON. A period that has
 * already ended is calculated in one pass through CargarQuincena, while the current one is
 * calculated live or as live days plus persisted history. Every action opens its own connections,
 * and the only shared state is the static DiaNum table. Mutating actions must first call
 * RechazarSiQuincenaEmitida.
 */
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>
/// Asistencia v2 — calculado dinámico (sin tablas de día). El expedient
/// trae horario/biométrico/checadas y la lógica pura calcula día a día.
/// Aquí: lectura de datos, lógica delgada y escritura SOLO de:
///   · asist_justificante (capturable). Una justificación con documento
///     deja de conteaar como falta (permiso con goce); sin documento
///     descuenta (falta injustificada).
///   · asist_configuracion (catálogo de estados, editable por fila).
///   · asist_ajuste (clase + totales, solo ENCIMA del calculado).
/// </summary>
public partial class AsistenciaController : ControllerBase
{
    /// <summary>
    /// Spanish day names, with and without accents and in any case, map to the same numbering as
    /// DayOfWeek: Sunday is 0 and Monday is 1.
    /// </summary>
    private static readonly Dictionary<string, int> DiaNum = new(StringComparer.OrdinalIgnoreCase)
    {
        ["Lunes"] = 1, ["Martes"] = 2, ["Miércoles"] = 3, ["Miercoles"] = 3,
        ["Jueves"] = 4, ["Viernes"] = 5, ["Sábado"] = 6, ["Sabado"] = 6, ["Domingo"] = 0
    };

    // ═════════════ Tableros ═════════════
    // Desde la emisión de nómina la quincena correspondiente solo se consulta:
    // se rechazan modificaciones al registro (asistencia, checadas, ajustes y
    // etiquetas de fecha).

    /// <summary>
    /// Rechaza la modificación si la quincena de la fecha ya fue emitida como
    /// nómina. Devuelve null si se puede modificar; en caso contrario el
    /// BadRequest que la acción debe retornar.
    /// </summary>
    private async Task<IActionResult?> RechazarSiQuincenaEmitida(DateTime? fecha)
    {
        // With no date there is no fortnight to check, so the change is allowed.
        if (!fecha.HasValue) return null;
        // Only the fortnight's start and end are used to ask whether it has been issued.
        var (qI, qF, _, _) = AsistenciaCalculo.QuincenaActual(fecha.Value);
        // If the fortnight has not been issued, null tells the caller to go on with the write.
        if (!await NominaRoles.QuincenaEmitida(qI, qF)) return null;
        // The caller must return this result as it is, so that nothing is written for a fortnight
        // that has been issued.
        return BadRequest("La quincena ya fue emitida como nómina; el registro solo se puede consultar.");
    }

    /// <summary>Semana en curso (Lun–Dom) + incidencias.</summary>
    [HttpGet("semanal")]
    public async Task<IActionResult> Semanal()
    {
        // The week is taken from the calendar date, not from the day cut-off that TableroDia
        // applies.
        var (s, e, _, _) = AsistenciaCalculo.SemanaActual(DateTime.Today);
        // The scheme pair (lv, ado) is passed unchanged into every calculation on this board.
        var (lv, ado) = EsquemasLabConf();
        var data = await CargarSemanaVivo(s, e, lv, ado);
        // The summary counts the same days that are returned, so the totals always match the
        // detail.
        return Ok(new
        {
            semana = new { s = s.ToString("yyyy-MM-dd"), e = e.ToString("yyyy-MM-dd") },
            resumen = ContarIncidencias(data.dias),
            dias = data.dias
        });
    }

    /// <summary>Résumen quincenal: semanas + acumulados (sábado→viernes).</summary>
    [HttpGet("quincenal")]
    public async Task<IActionResult> Quincenal([FromQuery] DateTime? fecha)
    {
        // A missing date falls back to today's fortnight.
        var (qI, qF, _, _) = AsistenciaCalculo.QuincenaActual(fecha ?? DateTime.Today);
        var (lv, ado) = EsquemasLabConf();
        // A single connection serves the employee query, the header/config load and every week's
        // calculation below.
        await using var db = await AsistenciaCalculo.AbrirAsync();
        // PassFiltro fills @pf. When it is NULL every employee is listed; otherwise only the
        // ExpedienteIds in its comma-separated list are kept, via STRING_SPLIT.
        var emps = await db.QueryAsync<EmpDia>(AsistenciaCalculo.SqlEmpresasYEmpleados(
            "AND (@pf IS NULL OR e.ExpedienteId IN (SELECT value FROM STRING_SPLIT(@pf,',')))"),
            new { pf = AsistenciaCalculo.PassFiltro() });
        var semanas = new List<object>();
        // Every listed employee starts with a zeroed accumulator, so an employee with no
        // calculated days still appears with zeros.
        var empAcc = emps.ToDictionary(e => e.Id, _ => new EmpAcum());
        // The header/config context is loaded once here and reused for each week, instead of being
        // loaded once per week.
        var cabECtx = await CargarCabeceraEConfigAsync(db);
        // The weeks are calculated one at a time, but they all add into the same accumulators, so
        // the totals cover the whole fortnight.
        foreach (var (s, e) in AsistenciaCalculo.SemanasQuincena(qI, qF))
        {
            var cal = await AsistenciaCalculo.CalcularSemanaAsync(s, e, AsistenciaCalculo.PassFiltro(), db, lv, ado, cabECtx);
            // The week labels sent to the client are the bounds shifted by LunesOffset; the
            // calculation itself uses the unshifted s and e.
            var desde = s.AddDays(AsistenciaCalculo.LunesOffset(s));
            var hasta = e.AddDays(AsistenciaCalculo.LunesOffset(e));
            semanas.Add(new { inicio = desde.ToString("yyyy-MM-dd"), fin = hasta.ToString("yyyy-MM-dd"),
                numero = AsistenciaCalculo.NumeroSemana(desde) });
            foreach (var emp in emps)
            {
                var acc = empAcc[emp.Id];
                // An employee who is missing from this week's calculation adds nothing for that
                // week.
                if (!cal.TryGetValue(emp.Id, out var dias)) continue;
                foreach (var d in dias)
                {
                    // AcumularDia runs for every day, non-working days included; only the Diff
                    // below depends on the kind of day.
                    AsistenciaCalculo.AcumularDia(acc, d);
                    // Days with IncBaja add BajaIncompleta instead of DifDia, and the continue
                    // lets them count even when the day is not a working day.
                    if (d.IncBaja) { acc.Diff += AsistenciaCalculo.BajaIncompleta(d); continue; }
                    // Other non-working days add nothing to Diff.
                    if (!d.EsLaborable) continue;
                    acc.Diff += AsistenciaCalculo.DifDia(d);
                }
            }
        }
        // The same accumulator objects are handed over, so whatever the injection changes is what
        // the response returns; it must run after the accumulation loop.
        await InyectarAfectadosAsync(db, empAcc.Values.ToList(), qI, qF);

        // featProy gate: ProyHeMult requiere VER:FL_HormigaBalanceo.
        // Si el feature está OFF, los acumuladores siguen calculados pero el
        // campo ProyHeMult viaja en null y la UI omite el bloque.
        bool featProy = await FeatureGuard.FeatureActivoAsync(
            User, "FL_HormigaBalanceo", FeatureGuard.Ver,
            null, HttpContext.RequestAborted);

        // ProyHeMult is rounded to two decimals when the feature is on; the other totals are sent
        // either way.
        return Ok(new
        {
            quincena = new { inicio = qI.ToString("yyyy-MM-dd"), fin = qF.ToString("yyyy-MM-dd") },
            semanas,
            acumulados = emps.Select(e =>
            {
                var acc = empAcc[e.Id];
                return new
                {
                    empleadoId = e.Id, codigo = e.Codigo, nombre = e.Nombre,
                    centro = e.Centro, area = e.Area,
                    dias = e.Dias,
                    retardos = acc.Retardos, ausencias = acc.Ausencias,
                    faltas = acc.Faltas,
                    porMinutos = acc.PorMinutos,
                    diff = acc.Diff,
                    heTrabaja = acc.HeTrabaja,
                    heDescansa = acc.HeDescansa,
                    ProyHeMult = featProy ? (decimal?)Math.Round(acc.ProyHeMult, 2)
                                  : null
                };
            })
        });
    }

    /// <summary>
    /// Semanas de la quincena siempre en vivo: al entrar al tablero ya
    /// trae lo más reciente.
    /// </summary>
    [HttpGet("tablero")]
    public async Task<IActionResult> Tablero([FromQuery] DateTime? fecha)
    {
        // The fortnight containing the requested date, or today's fortnight, is the one loaded.
        var (qI, qF, _, _) = AsistenciaCalculo.QuincenaActual(fecha ?? DateTime.Today);
        var (lv, ado) = EsquemasLabConf();
        // Quincena ya cerrada: se carga completa de una vez.
        if (qF < DateTime.Today)
            return await Tablero(await CargarQuincena(qI, qF, lv, ado));

        // For an open fortnight each week is loaded live on its own; each week carries its own
        // summary and nothing is added up across weeks.
        var semanas = new List<object>();
        foreach (var (s, e) in AsistenciaCalculo.SemanasQuincena(qI, qF))
        {
            var data = await CargarSemanaVivo(s, e, lv, ado);
            semanas.Add(new
            {
                inicio = s.ToString("yyyy-MM-dd"), fin = e.ToString("yyyy-MM-dd"),
                resumen = ContarIncidencias(data.dias), dias = data.dias
            });
        }
        // Centres are listed only for an open fortnight; the closed case is answered above.
        return Ok(new
        {
            quincena = new { inicio = qI.ToString("yyyy-MM-dd"), fin = qF.ToString("yyyy-MM-dd") },
            semanas,
            centros = await CentrosAsync()
        });
    }

    /// <summary>Actividad Diaria: desglose día a día; agrupado por centro.</summary>
    [HttpGet("tablero-dia")]
    public async Task<IActionResult> TableroDia([FromQuery] DateTime? fecha, string? centro, string? area)
    {
        // The working "today" comes from the calendar date together with the configured day
        // cut-off, and it limits which day columns are shown.
        var hoy = AsistenciaCalculo.HoyAl(DateTime.Today,
            await AsistenciaCalculo.CorteDiaAsync(HttpContext.RequestAborted));
        // The range runs Monday to Saturday: for a Wednesday, semana is the Monday two days
        // earlier and sabado is the Saturday three days later.
        var semana = AsistenciaCalculo.LunesDe(fecha ?? hoy);
        var sabado = semana.AddDays(5);
        var (lv, ado) = EsquemasLabConf();
        // Semana en curso: calculo en vivo hasta el último día con dato en
        // BD; semanas pasadas: cálculo de la semana completa.
        var cal = sabado >= hoy
            ? await CalcularVivoEhistoricoAsync(semana, sabado, hoy, lv, ado)
            : await AsistenciaCalculo.CalcularSemanaAsync(semana, sabado, AsistenciaCalculo.PassFiltro());
        // The stored rows for the same Monday–Saturday range are keyed by (employee id,
        // yyyy-MM-dd) and are read on a separate connection, after the calculation.
        await using var db = await AsistenciaCalculo.AbrirAsync();
        var rows = await AsistenciaCalculo.LeerDiasAsync(db, semana, sabado, AsistenciaCalculo.PassFiltro());
        // The employee list is not filtered here; the centro/area filter is applied only after
        // every card has been built.
        var emps = await db.QueryAsync<EmpDia>(AsistenciaCalculo.SqlEmpresasYEmpleados());

        // Only Monday to Friday get columns, and only those not later than the working today, so
        // Saturday is calculated but never shown.
        var dias = new[] { "Lunes", "Martes", "Miercoles", "Jueves", "Viernes" }
            .Select((d, i) => (d, f: semana.AddDays(i)))
            .Where(x => x.f <= hoy).ToList();

        // Per-card counters, starting at zero for each employee: nl is the net count, and he and
        // herd hold extra minutes on working days and on rest days.
        var items = emps.Select(e =>
        {
            int nl = 0, ret = 0, aus = 0, fal = 0, dd = 0, inh = 0,
                vac = 0, perm = 0, sus = 0, rem = 0, he = 0, herd = 0;
            var celdas = dias.Select(x =>
            {
                // db1 stays null when the employee has no calculated days.
                cal.TryGetValue(e.Id, out var db1);
                // A cell is empty when there is no calculation for the employee or no stored row
                // for that date.
                if (db1 == null || !rows.TryGetValue((e.Id, x.f.ToString("yyyy-MM-dd")), out var r))
                {
                    // Día previo a su ingreso (cortes de vacaciones /
                    // kardex viejos): sin dato real → no cuenta como
                    // "laboró", va a inhábiles.
                    bool preIngreso = e.Ingreso.HasValue && x.f < e.Ingreso.Value.Date;
                    // A day that is not pre-ingreso and is calculated as non-working counts both
                    // as a rest day and in the net count; any other empty cell counts as inhábil.
                    bool descAlta = !preIngreso && db1?.FirstOrDefault(d => d.Fecha.Date == x.f.Date)?.EsLaborable == false;
                    if (descAlta) { dd++; nl++; }
                    else inh++;
                    return new { fecha = x.f.ToString("yyyy-MM-dd"), dia = x.d,
                        clase = preIngreso ? "pre-ingreso" : descAlta ? "inhabil" : "inhabil-sin-alta", texto = "",
                        entrada = (string?)null, comida = (string?)null,
                        regreso = (string?)null, salida = (string?)null,
                        horas = 0m, heMin = 0, hePendienteMin = 0 };
                }
                // The calculated day is matched to the stored row by date string; First throws if
                // the calculation has no entry for that date.
                var dia = db1.First(d => d.Fecha.ToString("yyyy-MM-dd") == r.Fecha);
                // Baja incompleta cuenta siempre como falta AUNQUE tenga
                // retardo previo.
                if (dia.IncBaja) fal++;
                else switch (dia.Clase)
                {
                    // Classes not listed here, such as ordinary days, add to no bucket counter.
                    case "retardo": ret++; break;
                    case "ausencia": aus++; break;
                    case "falta": fal++; break;
                    case "descanso": dd++; break;
                    case "vacaciones": vac++; break;
                    case "permiso": perm++; break;
                    case "suspension": sus++; break;
                    case "remoto": rem++; break;
                }
                // Every state except these six adds to the net count, so a Retardo or a Falta
                // still counts as a day in the net.
                if (dia.Estado != "Descanso" && dia.Estado != "Sin alta" && dia.Estado != "Vacaciones"
                    && dia.Estado != "Permiso" && dia.Estado != "Suspensión" && dia.Estado != "Remoto") nl++;
                // Extra minutes are added only for states that EstadoConChecada accepts as having
                // punches; the rest-day minutes below are capped at the employee's JornadaMin.
                if (AsistenciaCalculo.EstadoConChecada(dia.Estado)) he += dia.ExtraMin;
                // HE en descanso: horas registradas que no son extra pero tampoco
                // faltan (cap al día laborable).
                if (AsistenciaCalculo.TrabajoNoContabilizable(dia))
                    herd += Math.Min(AsistenciaCalculo.MinDia(dia), e.JornadaMin);
                // Trabajó pero registró 0 horas → ausencia por cálculo.
                // El estado no cambia, solo la cuenta de la tarjeta.
                if (x.d != "Sabado")
                    nl += Math.Max(0, AsistenciaCalculo.AjustarAusenciaPorCalculo(1m,
                        AsistenciaCalculo.MinDia(dia) > 0,
                        AsistenciaCalculo.TrabajoNoContabilizable(dia)));
                // The short label for the cell, for example VAC or DD; states not listed get an
                // empty label.
                var txt = dia.Estado switch
                {
                    "Falta" => "⚠", "Ausencia justificada" => "AJ",
                    "Incapacidad IMSS" => "INC", "Licencia" => "LC",
                    "Retardo" => "●", "Descanso" => "DD",
                    "Vacaciones" => "VAC", "Permiso" => "PER",
                    "Remoto" => "REM",
                    "Incapacidad paga empresa" => "EMP", "Suspensión" => "SUS",
                    "Baja" => "⚠",
                    _ => ""
                };
                // The CSS class: a day with IncBaja and non-negative ExtraMin is shown as falta
                // whatever its own class, Remoto is always remoto and company-paid incapacity is
                // shown as ordinario.
                string clase = dia.Estado switch
                {
                    "Remoto" => "remoto",
                    "Incapacidad paga empresa" => "ordinario",
                    // Retardo con baja encima: se exhibe como falta (morado).
                    "Retardo" => dia.IncBaja && dia.ExtraMin >= 0 ? "falta" : "retardo",
                    _ => dia.IncBaja && dia.ExtraMin >= 0 ? "falta" : dia.Clase,
                };
                // Times are shown as hh:mm or null, and hours are the day's minutes divided by 60
                // and rounded to one decimal: 485 minutes gives 8.1.
                return new
                {
                    fecha = x.f.ToString("yyyy-MM-dd"), dia = x.d,
                    clase, texto = txt,
                    entrada = dia.Entrada?.ToString(@"HH\:mm"),
                    comida = dia.Comida?.ToString(@"HH\:mm"),
                    regreso = dia.Regreso?.ToString(@"HH\:mm"),
                    salida = dia.Salida?.ToString(@"HH\:mm"),
                    horas = Math.Round(AsistenciaCalculo.MinDia(dia) / 60m, 1),
                    heMin = dia.ExtraMin,
                    hePendienteMin = AsistenciaCalculo.MinPendienteDia(dia)
                };
            }).ToList();
            // heMin and heTrabajoMin carry the same working-day extra minutes.
            return new
            {
                empleadoId = e.Id, codigo = e.Codigo, nombre = e.Nombre,
                centro = e.Centro, area = e.Area,
                neto = nl, retardos = ret, ausencias = aus, faltas = fal,
                diasDescanso = dd, inhabiles = inh, vacaciones = vac,
                permisos = perm, suspensiones = sus, remotos = rem,
                heMin = he, heTrabajoMin = he, heDescansoMin = herd,
                dias = celdas
            };
        })
        .Where(i => (centro == null || i.centro == centro)
            && (area == null || i.area == area)).ToList();

        // Pending extra-time adjustments are loaded only when some visible cell has extra or
        // pending minutes; otherwise the field is null.
        var conExtraPend = items.Any(it => it.dias.Any(d => d.heMin > 0 || d.hePendienteMin > 0));
        return Ok(new
        {
            semana = new
            {
                inicio = semana.ToString("yyyy-MM-dd"), fin = sabado.ToString("yyyy-MM-dd"),
                numero = AsistenciaCalculo.NumeroSemana(semana)
            },
            dias = dias.Select(x => x.d),
            empleados = items,
            porCentro = items.GroupBy(i => i.centro ?? "(sin centro)")
                .Select(g => new
                {
                    centro = g.Key,
                    empleados = g.Count(),
                    neto = g.Sum(x => x.neto),
                    ret = g.Sum(x => x.retardos), aus = g.Sum(x => x.ausencias), fal = g.Sum(x => x.faltas)
                }),
            ajustesExtra = conExtraPend ? await AjustesDeSemanaAsync(semana, sabado) : null
        });
    }

    /// <summary>
    /// Cálculo de una semana con el corte del día en curso: vivo para los
    /// días hasta el último con dato en BD (respeta la hora de corte); días
    /// sin movimiento posterior vienen del historial persistido por el
    /// script (que aplica el mismo corte).
    /// </summary>
    private static async Task<Dictionary<int, List<AsistenciaCalculo.Dia>>>
        CalcularVivoEhistoricoAsync(DateTime desde, DateTime hasta, DateTime hoy,
            EnlaceComercialPro.Modulos.RRHH.Servicios.NominaCorreo verifExcepcion,
            EnlaceComercialPro.Modulos.Asistencia.Servicios.DescansoStore.AbiertoDescansos? esquemaAbierto = null)
    {
        // The last-data lookup, the live calculation and the history read all share this one
        // connection.
        await using var db = await AsistenciaCalculo.AbrirAsync();
        // This finds the last day within the range that has stored data.
        var ultimo = await AsistenciaCalculo.UltimoDiaConDatoAsync(
            db, AsistenciaCalculo.PassFiltro(), desde, hasta);
        // The live calculation stops at the earlier of that last day and today, or at today when
        // there is no data: with data through Wednesday and today Friday, tope is Wednesday.
        var tope = ultimo.HasValue && ultimo.Value < hoy ? ultimo.Value : hoy;
        // When tope falls before the start of the range there is nothing to calculate live, and
        // the dictionary starts empty.
        Dictionary<int, List<AsistenciaCalculo.Dia>> cal =
            tope < desde ? new() : await AsistenciaCalculo.CalcularSemanaAsync(
                desde, tope, AsistenciaCalculo.PassFiltro(), db, verifExcepcion, esquemaAbierto);
        if (tope < hasta)
        {
            // The days after tope come from the persisted payroll rows; the "resumen" keys are
            // skipped, and rows are appended only for employees already in cal.
            var rows = await AsistenciaCalculo.LeerTodoNominaAsync(
                db, tope.AddDays(1), hasta, AsistenciaCalculo.PassFiltro(), incluirAdMax: true);
            foreach (var kv in rows.Where(k => k.Key.Fecha != "resumen"))
                if (cal.TryGetValue(kv.Key.ExpedienteId, out var l)) l.Add(kv.Value);
            var emps = await db.QueryAsync<EmpDia>(AsistenciaCalculo.SqlEmpresasYEmpleados());
            // Work-cycle information is then added for the same tail range, so the historical days
            // match the live ones.
            await AsistenciaCalculo.InyectarCiclosExpedienteAsync(db, emps.ToList(),
                cal, tope.AddDays(1), hasta, AsistenciaCalculo.PassFiltro());
        }
        return cal;
    }

    /// <summary>Cálculo vivo de los datos + acumulados de una quincena.</summary>
    private async Task<(DateTime d, DateTime h, Dictionary<int, List<AsistenciaCalculo.Dia>> cal,
        IEnumerable<EmpDia> emps, Dictionary<int, EmpAcum> empAcc, int totalCols,
        int diasCaptura, int diasFeriado)>
        CargarQuincena(DateTime qI, DateTime qF,
            EnlaceComercialPro.Modulos.RRHH.Servicios.NominaCorreo verifExcepcion,
            EnlaceComercialPro.Modulos.Asistencia.Servicios.DescansoStore.AbiertoDescansos? esquemaAbierto = null)
    {
        // The calculation and the employee query share this connection, which stays open for the
        // injection at the end.
        await using var db = await AsistenciaCalculo.AbrirAsync();
        var cal = await AsistenciaCalculo.CalcularSemanaAsync(qI, qF, AsistenciaCalculo.PassFiltro(), db, verifExcepcion, esquemaAbierto);
        var emps = await db.QueryAsync<EmpDia>(AsistenciaCalculo.SqlEmpresasYEmpleados());
        // totalCols starts with a count, for each week, of up to five days from the week's end
        // that do not pass qF; it then gains one for every working, non-pre-ingreso day of every
        // employee.
        var totalCols = AsistenciaCalculo.SemanasQuincena(qI, qF)
            .Sum(s => Enumerable.Range(0, 5).Count(i => s.Item2.AddDays(i) <= qF));
        // diasCaptura counts the counted days whose information is in capture, and diasFeriado
        // those whose state is exactly "Feriado".
        int diasCaptura = 0, diasFeriado = 0;
        foreach (var ds in cal.Values)
            foreach (var d in ds)
                if (d.EsLaborable && !d.PreIngreso)
                { totalCols++; if (d.InformacionEnCaptura) diasCaptura++;
                    if (d.Estado == "Feriado") diasFeriado++; }
        var empAcc = emps.ToDictionary(e => e.Id, _ => new EmpAcum());
        foreach (var emp in emps)
        {
            if (!cal.TryGetValue(emp.Id, out var dias)) continue;
            // iBase becomes one past the first working day that has a base biometric, taking the
            // employee's BiomOverride into account; it stays 0 when there is none.
            int iBase = 0;
            for (int i = 0; i < dias.Count; i++)
                if (AsistenciaCalculo.TieneBiometricoBase(dias[i], emp.BiomOverride) && dias[i].EsLaborable)
                { iBase = i + 1; break; }
            // Days up to and including that day form the base part and the rest the live part: if
            // index 2 is the first such day, base is 0–2 and live is 3 onward. With none, every
            // day is base.
            var baseLocal = iBase > 0 ? dias.GetRange(0, iBase) : dias;
            var vivoLocal = iBase > 0 ? dias.GetRange(iBase, dias.Count - iBase) : new List<AsistenciaCalculo.Dia>();
            // Faltas are classified over both parts before anything is accumulated, so this call
            // must come before the two loops.
            AsistenciaCalculo.ClasificarFaltasBaseVsVivo(baseLocal, vivoLocal);
            foreach (var d in baseLocal)
            {
                // The last argument marks the day as base (false) or live (true); apart from that
                // the two loops add Diff the same way.
                AsistenciaCalculo.AcumularDiaAFecha(empAcc[emp.Id], d, qI, qF, false);
                if (d.IncBaja) { empAcc[emp.Id].Diff += AsistenciaCalculo.BajaIncompleta(d); continue; }
                if (!d.EsLaborable) continue;
                empAcc[emp.Id].Diff += AsistenciaCalculo.DifDia(d);
            }
            foreach (var d in vivoLocal)
            {
                AsistenciaCalculo.AcumularDiaAFecha(empAcc[emp.Id], d, qI, qF, true);
                if (d.IncBaja) { empAcc[emp.Id].Diff += AsistenciaCalculo.BajaIncompleta(d); continue; }
                if (!d.EsLaborable) continue;
                empAcc[emp.Id].Diff += AsistenciaCalculo.DifDia(d);
            }
        }
        // The injection is applied to these accumulators before they are returned, so the caller
        // receives them already adjusted.
        await InyectarAfectadosAsync(db, empAcc.Values.ToList(), qI, qF);
        return (qI, qF, cal, emps, empAcc, totalCols, diasCaptura, diasFeriado);
    }

    /// <summary>Tablero mensual: 5 semanas, card por persona (RH).</summary>
    [HttpGet("tablero-mensual")]
    public async Task<IActionResult> TableroMensual([FromQuery] DateTime? fecha)
    {
        // MesActual returns the month's bounds (Down, Up) and the month itself for the label.
        var d = EnlaceComercialPro.Modulos.Asistencia.Servicios.FaltasAcumuladas.MesActual(fecha ?? DateTime.Today);
        var (lv, ado) = EsquemasLabConf();
        // A month that has already ended goes through the full CargarQuincena calculation, and the
        // overload below adds the history-based series.
        if (d.Up < DateTime.Today)
            return await TableroMensual(d, await CargarQuincena(d.Down, d.Up, lv, ado), lv);
        await using var db = await AsistenciaCalculo.AbrirAsync();
        // For the current month there is no header context and no base/live split; every day is
        // accumulated as base.
        var cal = await AsistenciaCalculo.CalcularSemanaAsync(d.Down, d.Up, AsistenciaCalculo.PassFiltro(), db, lv, ado);
        var emps = await db.QueryAsync<EmpDia>(AsistenciaCalculo.SqlEmpresasYEmpleados());
        // The month is cut into weeks with the same helper the fortnight uses.
        var semanasMdl = AsistenciaCalculo.SemanasQuincena(d.Down, d.Up).ToList();
        var empAcc = emps.ToDictionary(e => e.Id, _ => new EmpAcum());
        foreach (var emp in emps)
        {
            if (!cal.TryGetValue(emp.Id, out var dias)) continue;
            foreach (var x in dias)
            {
                AsistenciaCalculo.AcumularDiaAFecha(empAcc[emp.Id], x, d.Down, d.Up, false);
                if (x.IncBaja) { empAcc[emp.Id].Diff += AsistenciaCalculo.BajaIncompleta(x); continue; }
                if (!x.EsLaborable) continue;
                empAcc[emp.Id].Diff += AsistenciaCalculo.DifDia(x);
            }
            // FaltasAcumuladas para el nivel de descuento mensual.
            var resF = EnlaceComercialPro.Modulos.Asistencia.Servicios.FaltasAcumuladas.Calcular(dias);
            empAcc[emp.Id].FaltasMes = resF.Total;
            empAcc[emp.Id].NivelMes = resF.Nivel;
        }
        await InyectarAfectadosAsync(db, empAcc.Values.ToList(), d.Down, d.Up);
        // Both quincena and mes carry the month's bounds here. In conteo, a, r, j, f and d are
        // Asist, Ret, Just, Faltas and Falt, and ProyHeMult is sent without the feature check.
        return Ok(new
        {
            quincena = new { inicio = d.Down.ToString("yyyy-MM-dd"), fin = d.Up.ToString("yyyy-MM-dd") },
            mes = new { inicio = d.Down.ToString("yyyy-MM-dd"), fin = d.Up.ToString("yyyy-MM-dd") },
            semanas = semanasMdl.Select(s => new
            {
                inicio = s.Item1.ToString("yyyy-MM-dd"), fin = s.Item2.ToString("yyyy-MM-dd"),
                numero = AsistenciaCalculo.NumeroSemana(s.Item1)
            }),
            personas = emps.Select(e => new
            {
                empleadoId = e.Id, codigo = e.Codigo, nombre = e.Nombre,
                centro = e.Centro, area = e.Area,
                neto = Math.Round(empAcc[e.Id].Neto, 2),
                conteo = new { a = empAcc[e.Id].Asist, r = empAcc[e.Id].Ret, j = empAcc[e.Id].Just, f = empAcc[e.Id].Faltas, d = empAcc[e.Id].Falt },
                diff = FormatearDiff(empAcc[e.Id].Diff),
                extras = FormatearExtras(empAcc[e.Id].HeTrabaja + empAcc[e.Id].HeDescansa),
                heTrabaja = FormatearExtras(empAcc[e.Id].HeTrabaja),
                heDescansa = FormatearExtras(empAcc[e.Id].HeDescansa),
                ProyHeMult = Math.Round(empAcc[e.Id].ProyHeMult, 2)
            })
        });
    }

    /// <summary>
    /// This overload builds the response for an ended month from the tuple that CargarQuincena
    /// returns.
    /// </summary>
    private async Task<IActionResult> TableroMensual(
        (DateTime Down, DateTime Up, DateTime Mes) d,
        (DateTime qI, DateTime qF, Dictionary<int, List<AsistenciaCalculo.Dia>> cal,
            IEnumerable<EmpDia> emps, Dictionary<int, EmpAcum> empAcc, int totalCols,
            int diasCaptura, int diasFeriado) q,
        EnlaceComercialPro.Modulos.RRHH.Servicios.NominaCorreo verifExcepcion)
    {
        var semanasMdl = AsistenciaCalculo.SemanasQuincena(d.Down, d.Up).ToList();
        // Sumar faltas efectivas del mes (para la card "F · N:0-4").
        foreach (var emp in q.emps)
        {
            // Employees without calculated days keep the FaltasMes and NivelMes they already had.
            if (!q.cal.TryGetValue(emp.Id, out var dias)) continue;
            var resF = EnlaceComercialPro.Modulos.Asistencia.Servicios.FaltasAcumuladas.Calcular(dias);
            q.empAcc[emp.Id].FaltasMes = resF.Total;
            q.empAcc[emp.Id].NivelMes = resF.Nivel;
        }
        // The month's calculation is combined with the absence history through
        // LeerHistorialFaltasAsync, up to the month's end, and the result is keyed by employee id.
        var serieFaltas = await FaltasAcumuladas.ConHistorialAsync(
            q.emps.Select(e => new { Id = e.Id, Nombre = e.Nombre, Ingreso = e.Ingreso }),
            q.cal, LeerHistorialFaltasAsync, d.Up);

        // featProy gate (ver comentario en Quincenal).
        bool featProy = await FeatureGuard.FeatureActivoAsync(
            User, "FL_HormigaBalanceo", FeatureGuard.Ver,
            null, HttpContext.RequestAborted);

        // The month label is the es-MX month name and year, passed through PrimeraMayuscula.
        return Ok(new
        {
            quincena = new
            {
                inicio = q.qI.ToString("yyyy-MM-dd"), fin = q.qF.ToString("yyyy-MM-dd"),
                cols = q.totalCols, captura = q.diasCaptura, feriados = q.diasFeriado
            },
            mes = new { inicio = d.Down.ToString("yyyy-MM-dd"), fin = d.Up.ToString("yyyy-MM-dd"),
                etiqueta = PrimeraMayuscula(d.Mes.ToString("MMMM yyyy", new System.Globalization.CultureInfo("es-MX"))) },
            semanas = semanasMdl.Select(s => new
            {
                inicio = s.Item1.ToString("yyyy-MM-dd"), fin = s.Item2.ToString("yyyy-MM-dd"),
                numero = AsistenciaCalculo.NumeroSemana(s.Item1)
            }),
            personas = q.emps.Select(e => new
            {
                empleadoId = e.Id, codigo = e.Codigo, nombre = e.Nombre,
                centro = e.Centro, area = e.Area,
                neto = Math.Round(q.empAcc[e.Id].Neto, 2),
                conteo = new { a = q.empAcc[e.Id].Asist, r = q.empAcc[e.Id].Ret, j = q.empAcc[e.Id].Just, f = q.empAcc[e.Id].Faltas, d = q.empAcc[e.Id].Falt },
                diff = FormatearDiff(q.empAcc[e.Id].Diff),
                diffMes = serieFaltas.TryGetValue(e.Id, out var r) ? (int?)r.Mes : null,
                // Serie completa una vez por mes: cada semana recibe su bloque
                // por periodos de corrimiento (0-4≈1, 5-9≈2 …), sin repetir el
                // total mensual en cada una.
                diffSemana = semanasMdl.Select(s => serieFaltas.TryGetValue(e.Id, out var r)
                        ? FaltasAcumuladas.NivelPeriodo(r, s.Item1)
                        : (int?)null).ToArray(),
                extras = FormatearExtras(q.empAcc[e.Id].HeTrabaja + q.empAcc[e.Id].HeDescansa),
                heTrabaja = FormatearExtras(q.empAcc[e.Id].HeTrabaja),
                heDescansa = FormatearExtras(q.empAcc[e.Id].HeDescansa),
                ProyHeMult = featProy ? (decimal?)Math.Round(q.empAcc[e.Id].ProyHeMult, 2)
                              : null
            })
        });
    }

    /// <summary>
    /// Tablero Mensual semanal REAL: una card por persona con el detalle de
    /// su semana indicada (colores de incidencia + horas).
    /// </summary>
    [HttpGet("tablero-semanal")]
    public async Task<IActionResult> TableroSemanal([FromQuery] DateTime? semana)
    {
        // The scheme pair is read first, since both branches below need it.
        var (lv, ado) = EsquemasLabConf();
        var s0 = AsistenciaCalculo.LunesDe(semana ?? DateTime.Today);
        // The card week runs Monday to Saturday, the same as in TableroDia.
        var s1 = s0.AddDays(5);
        Dictionary<int, List<AsistenciaCalculo.Dia>> cal;
        // A week whose Saturday is already past is calculated in full; otherwise the live loader
        // supplies the days.
        if (s1 < DateTime.Today)
            cal = await AsistenciaCalculo.CalcularSemanaAsync(s0, s1, AsistenciaCalculo.PassFiltro(), verifExcepcion: lv, esquemaAbierto: ado);
        else
        {
            var vivo = await CargarSemanaVivo(s0, s1, lv, ado);
            cal = vivo.cal;
        }
        // This connection serves the employee list and the official absences.
        await using var db = await AsistenciaCalculo.AbrirAsync();
        var emps = await db.QueryAsync<EmpDia>(AsistenciaCalculo.SqlEmpresasYEmpleados());
        // Faltas oficiales del semestre (hasta el fin de la semana
        // seleccionada, ≤ hoy) para el desglose y el contador ⓘ.
        var delPeriodo = await FaltasAcumuladas.OficialesHastaAsync(db, s1);
        // Official absences up to the week's end are kept only when getCuenta for the local day is
        // on or after FechaOficialFJF; they are grouped per employee and sorted by FechaInhabil.
        var semestrePorEmp = delPeriodo
            .Where(o => o.getCuenta(LocalDay()) >= FaltasAcumuladas.FechaOficialFJF)
            .GroupBy(o => o.EmpleadoId)
            .ToDictionary(g => g.Key, g => g.OrderBy(o => o.FechaInhabil).ToList());
        return Ok(new
        {
            semana = new
            {
                inicio = s0.ToString("yyyy-MM-dd"), fin = s1.ToString("yyyy-MM-dd"),
                numero = AsistenciaCalculo.NumeroSemana(s0)
            },
            resumen = ContarIncidencias(cal.Values.SelectMany(x => x.Select(d => d.Estado))),
            personas = emps.Select(e =>
            {
                // Employees without calculated days get an empty list, so their counts and neto
                // come out as zero.
                var dias = cal.TryGetValue(e.Id, out var l) ? l : new List<AsistenciaCalculo.Dia>();
                semestrePorEmp.TryGetValue(e.Id, out var semOfs);
                // The empty fallback lets PremioProyHe and ProyHeFech always receive a list.
                semOfs ??= new List<Servicios.FaltasAcumuladas.OficialRow>();
                // neto adds AjusteSemanal only for the days AceptaIncidencia accepts, and faltas
                // counts only the exact state "Falta".
                return new
                {
                    empleadoId = e.Id, codigo = e.Codigo, nombre = e.Nombre,
                    centro = e.Centro, area = e.Area,
                    neto = dias.Sum(d => AceptaIncidencia(d) ? AjusteSemanal(e, d) : 0),
                    faltas = dias.Count(d => d.Estado == "Falta"),
                    ProyHeMult = Math.Round(FaltasAcumuladas.PremioProyHe(semOfs), 2),
                    ProyHeFech = FaltasAcumuladas.ProyHeFech(semOfs),
                    dias = dias.Select(d => new
                    {
                        fecha = d.Fecha.ToString("yyyy-MM-dd"), dia = DiaCorto(d.Fecha),
                        clase = d.IncBaja && d.ExtraMin >= 0 ? "falta" : d.Clase,
                        estado = d.Estado, observacion = d.Observa,
                        incN = d.IncN, srclen = d.SrcLen, icon = d.Icon,
                        entrada = d.Entrada?.ToString(@"HH\:mm"),
                        comida = d.Comida?.ToString(@"HH\:mm"),
                        regreso = d.Regreso?.ToString(@"HH\:mm"),
                        salida = d.Salida?.ToString(@"HH\:mm"),
                        horas = Math.Round(AsistenciaCalculo.MinDia(d) / 60m, 1),
                        heMin = d.ExtraMin,
                        hePendienteMin = AsistenciaCalculo.MinPendienteDia(d)
                    }).ToList()
                };
            })
        });
    }

    // ═════════════ Lógica compartida ═════════════

    /// <summary>Calcula quincena o semana con o sin filtro de empleados.</summary>
    private async Task<Dictionary<int, List<AsistenciaCalculo.Dia>>> CalcularAsync(
        DateTime desde, DateTime hasta)
    {
        // Without a "filtro" query parameter the filter stays null, and every employee is
        // calculated.
        IEnumerable<int>? filtro = null;
        if (Request.Query.TryGetValue("filtro", out var f))
            filtro = f.ToString().Split(',').Select(x => int.TryParse(x, out var n) ? n : 0).Where(n => n > 0).ToList();
        var (lv, ado) = EsquemasLabConf();
        return await AsistenciaCalculo.CalcularSemanaAsync(desde, hasta, filtro,
            verifExcepcion: lv, esquemaAbierto: ado);
    }

    /// <summary>Mismas filas Empresa/Área/Empleado que alimentan la vista; para auditar desde Chrome.</summary>
    [HttpGet("debug-asistencia")]
    public async Task<IActionResult> DebugAsistencia()
    {
        // The same SQL as the boards is used, so the rows match what they show.
        await using var db = await AsistenciaCalculo.AbrirAsync();
        var emps = await db.QueryAsync<EmpDia>(AsistenciaCalculo.SqlEmpresasYEmpleados());
        return Ok(new { total = emps.Count(), emps });
    }

    /// <summary>
    /// Banderas de ajuste fijadas por quincena (objetivo de un movimiento
    /// con límite de semanas «<n>:q<i>…»): pertenencia efectiva de los
    /// días, como las semanas parciales de un kardex segmentado.
    /// </summary>
    private static void AplicarBanderasQuincena(
        IEnumerable<KeyValuePair<(int, string), AsistenciaCalculo.Dia>> rows,
        Dictionary<(int, string), AsistenciaCalculo.AjusteGuardado> ajustes)
    {
        // IncN is overwritten in place on each day that has a saved adjustment under the same
        // (employee, date) key; all other days keep their value.
        foreach (var kv in rows)
            if (ajustes.TryGetValue(kv.Key, out var aj))
                kv.Value.IncN = Asistencia.Servicios.SemanaCorridaMovimientos
                    .OverrideQuincena(aj.Clase);
    }

    /// <summary>Faltas → "⚠ N · M,M", retardos → "N=#", resto → "" (paridad con las demás letras).</summary>
    private static string LetraCatalogo(AsistenciaCalculo.Dia? dia)
    {
        // A missing day gives an empty label.
        if (dia == null) return "";
        var n = dia.IncN;
        // A retardo shows "n=#" only when its count is positive.
        if (dia.Clase == "retardo") return n > 0 ? $"{n}=#" : "";
        if (dia.Clase != "falta") return "";
        // SrcLen holds one line per source, with the &#10; entity turned back into newlines; null
        // gives no lines.
        var fechas = dia.SrcLen?.Replace("&#10;", "\n") ?? "";
        var lineas = string.IsNullOrEmpty(fechas)
            ? Array.Empty<string>() : fechas.Split('\n');
        // Faltas schema-dependent (descansas): se anota qué día extra
        // descansó esa falta. Valor SIEMPRE 0-31 (día del mes).
        var descSuf = "";
        // Null rest-day entries are dropped before the suffix is worked out.
        var descansos = dia.DescansoEn?.Where(x => x.HasValue).Select(x => x!.Value).ToList();
        if (descansos is { Count: > 0 })
        {
            // A single rest day is used as it is. Several are used only when they form a
            // contiguous run, taking the first: [12,13,14] gives 12, while [12,14] gives null.
            double? dia0 = descansos.Count == 1
                ? descansos[0]
                : (descansos[^1] - descansos[0] == descansos.Count - 1 ? descansos[0] : null);
            // The suffix is added only for values from 0 to 31.
            if (dia0 is >= 0 and <= 31) descSuf = $" , Des: {(int)dia0.Value}";
        }
        var partes = new List<string>();
        // Up to n lines are used; from each, the text before the first '|' is trimmed, and blank
        // lines are skipped.
        for (int i = 0; i < n && i < lineas.Length; i++)
            if (!string.IsNullOrWhiteSpace(lineas[i])) partes.Add(lineas[i].Split('|')[0].Trim());
        // Examples: n=1 gives "⚠ A"; n=3 with parts A and B gives "⚠ 3 · A,B·+1"; n=3 with no
        // parts gives "⚠ 3".
        var extra = n - partes.Count;
        var core = n == 1 ? "⚠ " + (partes.Count > 0 ? partes[0] : "")
                 : partes.Count > 0 ? $"⚠ {n} · " + string.Join(",", partes) + (extra > 0 ? $"·+{extra}" : "")
                 : $"⚠ {n}";
        return core + descSuf;
    }

    /// <summary>
    /// Incidencia personalizada → (numeroLetras, conFolio): "AJ123" / "LC123" /
    /// "AJ123+" (con folio CFDI). null si no es un prefijo reconocido.
    /// </summary>
    private static (int n, bool cfdi)? ParsearIncidenciaLetra(string s)
    {
        // At least three characters are needed: the two-letter prefix and a digit.
        if (string.IsNullOrEmpty(s) || s.Length < 3) return null;
        // The prefix is compared without regard to case, so "aj" and "Lc" are accepted.
        char p = char.ToUpperInvariant(s[0]), q = char.ToUpperInvariant(s[1]);
        bool aj = p == 'A' && q == 'J', lc = p == 'L' && q == 'C';
        if (!aj && !lc) return null;
        // i moves past the run of digits that follows the prefix.
        int i = 2; while (i < s.Length && char.IsDigit(s[i])) i++;
        // A prefix with no digits after it is not an incidence.
        if (i == 2) return null;
        // The folio flag is set only when '+' comes right after the digits.
        bool cfdi = i < s.Length && s[i] == '+';
        // "aj123+" gives (123, true) and "LC7x" gives (7, false); anything after the flag is
        // ignored.
        return (int.Parse(s[2..i]), cfdi);
    }

    // Nombres de día/periodo y semana compartidos (PeriodoSemanaFmt).
    private static string DiaCorto(DateTime f) => EnlaceComercialPro.Modulos.RRHH.Verificacion.PeriodoSemanaFmt.DiaCorto(f);
    /// <summary>
    /// The week's Monday is passed in, and the period text comes from the shared formatter.
    /// </summary>
    private static string Periodo(DateTime lun) => EnlaceComercialPro.Modulos.RRHH.Verificacion.PeriodoSemanaFmt.Periodo(lun);
    private static int? ParseHora(string? hm) => EnlaceComercialPro.Modulos.RRHH.Verificacion.PeriodoSemanaFmt.ParseHoraHm(hm);
    /// <summary>
    /// Unlike ParseHora, this returns 0 when the text is not a valid hour.
    /// </summary>
    private static int ParseHoraReq(string? hm) => EnlaceComercialPro.Modulos.RRHH.Verificacion.PeriodoSemanaFmt.ParseHoraHm(hm) ?? 0;

    /// <summary>
    /// Alta del movimiento de ciclo (heredar esquema sucesor antes de HoraNormalCiclo);
    /// mismo cuerpo desde tablero-captura y asistencia/capturar.
    /// </summary>
    private static async Task<(List<object>? lista, string? error)> AltaCicloAsync(
        Kardex.Servicios.MovimientoControl controlMov, SqlConnection con, SqlTransaction tx, int empId,
        DateTime inicio, DateTime? fin, bool engloba = false)
    {
        // The sub-cycles are captured before the alta changes the kardex. This is done only for
        // engloba, which requires fin.
        var subciclos = engloba
            ? await CalcularSubciclosDentroAsync(con, tx, empId, inicio, fin!.Value)
            : null;
        // The payroll opt-in is read inside the same transaction and passed to AltaAsync through
        // AbieMixto.
        var nominaOptIn = await VacacionesStore.NominaOptInEmpleadoAsync(con, tx, empId);
        var (lista, conflicto) = await controlMov.AltaAsync(
            con, tx, empId, inicio, fin, false, VacacionesStore.AbieMixto(nominaOptIn));
        // On a conflict there is no list, nothing is copied, and the message comes from MsgChoque.
        if (conflicto is not null)
        {
            var (disp, ocupadoyA) = conflicto.Value;
            return (null, MsgChoque(disp, ocupadoyA));
        }
        // The start dates of the created movements, as yyyy-MM-dd, identify the successors; a null
        // list counts as empty.
        var fechasCreadas = (lista ?? []).Select(x => (string)x.inicio.ToString("yyyy-MM-dd")).ToList();
        // Sub-cycles are copied only when engloba captured at least one.
        if (engloba && subciclos is { Count: > 0 })
            await CopiarSubciclosSuc2Modal(con, tx, empId, subciclos, fechasCreadas);
        return (lista, null);
    }

    /// <summary>
    /// Request body for the capture action: the employees, the date as text and the action name.
    /// </summary>
    public record CapturaAsistenciaReq(List<int>? empleados, string fecha, string accion);

    /// <summary>
    /// Persiste el estado resuelto del día en asist_ajustes (la tabla real
    /// de la captura) — distinto del registro de aprobaciones.
    /// </summary>
    private async Task PersistirAjusteDiaAsync(int empleadoId, string fecha, string clase, string etq)
        => await AsistenciaCalculo.AplicarAjusteDiaAsync(
            empleadoId, fecha, clase, etq, AppSesion.UsuarioId(User));

    /// <summary>
    /// Fin del régimen acumulado: primer día hábil tras el inicio en que el
    /// plazo en z-días alcanza el del inicio. null si el ciclo no termina.
    /// </summary>
    private static DateTime? FinAcumulado365((DateTime inicio, DateTime? fin)[] ciclos)
    {
        // The first cycle's start is the reference; when it is 1900-01-01 the second cycle's start
        // is used, which requires at least two cycles.
        var ini = ciclos[0].inicio;
        if (ini == new DateTime(1900, 1, 1)) ini = ciclos[1].inicio;
        // z is the z-day term at the start; the scan looks for the first later day whose term
        // reaches it.
        var z = Asistencia.Servicios.KuContratos.DiasZPlazo(ini);
        var get = AsistenciaCalculo.GetCuentaDia();
        // The scan goes forward one day at a time, skipping Saturdays and Sundays, up to 3650 days
        // after KuContratos.Hoy(); if no day reaches z, the result is null.
        for (var d = ini.AddDays(1); d <= Asistencia.Servicios.KuContratos.Hoy().AddDays(3650); d = d.AddDays(1))
        {
            if (d.DayOfWeek is DayOfWeek.Saturday or DayOfWeek.Sunday) continue;
            if (Asistencia.Servicios.KuContratos.DiasZPlazo(get(d)) >= z) return d;
        }
        return null;
    }

    /// <summary>
    /// Sub-ciclos (operativos, no sentido contable) del empleado que caen
    /// DENTRO del rango [inicio, fin]. Se calculan al ALTA para heredarlos
    /// a los huecos/sucesores que el engloba parte. Lista de (inicio, fin).
    /// Corre dentro de la transacción del alta.
    /// </summary>
    private static async Task<List<(DateTime inicio, DateTime fin)>> CalcularSubciclosDentroAsync(
        SqlConnection con, SqlTransaction tx, int empleadoId, DateTime inicio, DateTime fin)
    {
        // Only closed kardex rows that lie entirely within [inicio, fin] are considered, and they
        // are read in the caller's transaction.
        var resultado = new List<(DateTime, DateTime)>();
        var filas = await con.QueryAsync<(DateTime Inicio, DateTime? Fin)>(
            @"SELECT CAST(FechaInicio AS DATE), CAST(FechaFin AS DATE) FROM asist_kardex
              WHERE ExpedienteId = @id AND FechaFin IS NOT NULL
                AND FechaInicio >= @a AND FechaFin <= @b",
            new { id = empleadoId, a = inicio, b = fin }, tx);
        // Each row is turned into its anniversary period, and periods without an end are dropped.
        var periodos = filas.Select(f => Kardex.Valoracion.Aniversario.Calcular(f.Inicio, f.Fin!.Value))
            .Where(p => p.Fin.HasValue).Select(p => (Inicio: p.Inicio, Fin: p.Fin!.Value)).ToList();
        foreach (var p in periodos)
        {
            // A period that lies strictly inside another is skipped: with days 1–100 and 20–50,
            // only 1–100 is kept. Identical duplicates do not exclude each other.
            if (periodos.Any(o => o != p && o.Inicio <= p.Inicio && o.Fin >= p.Fin
                && (o.Inicio < p.Inicio || o.Fin > p.Fin)))
                continue; // padre estricto: se queda en inicio/fin, no es sub-ciclo
            resultado.Add(p);
        }
        return resultado;
    }

    /// <summary>
    /// Copia los sub-ciclos heredados (snapshot del engloba) a los sucesores
    /// creados por el parto del engloba: cada sucesor recibe los sub-ciclos
    /// que caen DENTRO de él, con Origen 'EngloParte'.
    /// </summary>
    private static async Task CopiarSubciclosSuc2Modal(SqlConnection con, SqlTransaction tx,
        int empleadoId, List<(DateTime inicio, DateTime fin)> subciclos, List<string> fechasCreadas)
    {
        // Each created start date is looked up to find the kardex row that becomes the parent.
        foreach (var f in fechasCreadas)
        {
            var d0 = DateTime.Parse(f);
            var parent = await con.QueryFirstOrDefaultAsync<int?>(
                "SELECT TOP 1 Id FROM asist_kardex WHERE ExpedienteId = @id AND CAST(FechaInicio AS DATE) = @d",
                new { id = empleadoId, d = d0 }, tx);
            // A start date with no matching row is skipped.
            if (parent == null) continue;
            foreach (var (i, fe) in subciclos)
            {
                // Only the sub-cycle's start is compared with the successors' starts; its end is
                // not checked here.
                if (i < d0) continue;
                if (fechasCreadas.Any(g => DateTime.Parse(g) > d0 && DateTime.Parse(g) <= i)) continue;
                // A sub-cycle is skipped if any kardex row already starts on its date, so it is
                // never inserted twice, whether for a second successor or on a rerun.
                var yaHay = await con.ExecuteScalarAsync<int>(
                    "SELECT COUNT(*) FROM asist_kardex WHERE ExpedienteId = @id AND CAST(FechaInicio AS DATE) = @d",
                    new { id = empleadoId, d = i }, tx);
                if (yaHay > 0) continue;
                // Día libre al cierre (canon sáb/dom; inhabilitadas en append).
                var (ci, cf) = Kardex.Valoracion.Aniversario.CanonDiaLibreV2(i, fe);
                // The row is inserted with the bounds from CanonDiaLibreV2, Origen 'EngloParte'
                // and a link to the parent, in the caller's transaction.
                await con.ExecuteAsync(
                    @"INSERT INTO asist_kardex (ExpedienteId, FechaInicio, FechaFin, HistoriaId, Origen, KardexPadreId)
                      VALUES (@id, @hi, @hf, NULL, 'EngloParte', @p)",
                    new { id = empleadoId, hi = ci, hf = cf, p = parent.Value }, tx);
            }
        }
    }

    /// <summary>
    /// Nombre del concepto que un status representa, para las leyendas del
    /// panel de Personal (overlays agrupados "Vac (... d)" / "Por pagar").
    /// </summary>
    private static string? ConceptoDeStatus(string status) => status switch
    {
        "vacation"        => "Vacaciones",
        "naturaleza"      => "Descanso",
        "por_pagar"       => "Por pagar",
        "licencia_madre"  => "Lic. maternidad",
        "responsabilidad" => "Responsabilidad",
        "reemplazo"       => "Reemplazo",
        "elegido"         => "Elegido",
        _                 => null,
    };

    // LunesDe compartido (PeriodoSemanaFmt).
    private static DateTime LunesDe(DateTime? f) => EnlaceComercialPro.Modulos.RRHH.Verificacion.PeriodoSemanaFmt.LunesDe(f);
    private record EmpRow(int Id, int ExpedienteId, string Codigo, string Nombre, string Centro, string Area, string Empresa, string Puesto);

    /// <summary>
    /// Overload that reads the scheme pair and the working today (after the cut-off) itself, then
    /// runs the full calculation.
    /// </summary>
    private async Task<Dictionary<int, List<AsistenciaCalculo.Dia>>> CalcularVivoEhistoricoAsync(DateTime d, DateTime h)
    {
        var (lv, ado) = EsquemasLabConf();
        return await CalcularVivoEhistoricoAsync(d, h, await AsistenciaCalculo.HoyAlAsync(HttpContext.RequestAborted), lv, ado);
    }

    /// <summary>
    /// Each accumulator gets its payroll adjustments and then the injection for its crew over the
    /// given range.
    /// </summary>
    private async Task InyectarAfectadosAsync(SqlConnection con,
        IEnumerable<EnlaceComercialPro.Modulos.Nomina.Servicios.AsistenciaNomina.EmpNom> afectados,
        DateTime desde, DateTime hasta)
    {
        // Sin esta inyección la cuadrilla afectada cobraría el día entero
        // (OPERP igual, OPERL/AUX/PEOF por evento): el ajuste define el
        // importe de esos días y se reparte como extra al cobrar.
        var pay = await NominaService.CargarOperPayAsync(AsistenciaCalculo.Cs, con);
        // An employee without a position gets the default position from GetValueOrDefault; when no
        // crew matches, cuadE stays null and is passed on as null.
        foreach (var en in afectados)
        {
            en.Ajustes = await NominaService.LeerAjustesAsync(con, EmpMalla(con, en), null);
            pay.Cuadrillas.TryGetValue(pay.PosByEmp.GetValueOrDefault(en.Emp.Id), out var cuadE);
            OperEventos.InyectarAfectadosOriginales(en, desde, hasta, cuadE, pay);
        }
    }

    /// <summary>
    /// Faltas acumuladas del historial + cálculo vivo combinados, desde el
    /// inicio del mes del último día con dato hasta la fecha indicada.
    /// </summary>
    private async Task<Dictionary<int, EnlaceComercialPro.Modulos.Asistencia.Servicios.FaltasAcumuladas.ResultadoHistorial>>
        LeerHistorialFaltasAsync(DateTime hasta)
    {
        // Reads the latest stored date that is not after hasta; comparing yyyy-MM-dd text keeps
        // date order.
        await using var db = await AsistenciaCalculo.AbrirAsync();
        var ultima = await db.QueryFirstOrDefaultAsync<string>(
            "SELECT MAX(Fecha) FROM asist_dia WHERE Fecha <= @h", new { h = hasta.ToString("yyyy-MM-dd") });
        // With no stored data the result is an empty dictionary.
        if (ultima == null) return new();
        // The range starts on the first of that latest date's month: YYYY-MM-DD becomes
        // YYYY-MM-01.
        var desde = DateTime.Parse(ultima.Substring(0, 7) + "-01");
        // The live-plus-history calculation runs from that day to hasta, and the absences are
        // totalled from the same start.
        var cal = await CalcularVivoEhistoricoAsync(desde, hasta);
        return EnlaceComercialPro.Modulos.Asistencia.Servicios.FaltasAcumuladas.CalcularARango(cal, desde);
    }

}
