/*
 * Builds one Monday-to-Sunday attendance week for every employee in scope. It turns raw punches,
 * shifts, rest roles, justifications, holidays and overtime into one coded cell per day, plus
 * weekly totals, payroll lines and an estimated deduction. Shared context is loaded first; when
 * closing, the payroll database is also opened to resolve each employee's payroll code, salary and
 * period type, and to check that the needed concepts exist. Each day is read by
 * RelojAsistencia.InterpretarDia and then adjusted by configuration, exclusions and pending items.
 * Warnings go to Avisos and anything that must stop the close goes to Bloqueos; both are
 * deduplicated at the end.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>Construye la data de la semana lunes..domingo: por empleado, cada día
    /// interpretado con sus checadas, turno y justificantes, más los avisos y
    /// bloqueos del cierre. Todo se calcula AQUÍ; el JS solo lo pinta.</summary>
    private async Task<Semana> ConstruirSemanaAsync(SqlConnection db, DateTime lunes, DateTime dom, bool cierre,
        int? centro = null, int? soloExp = null, PeriodoCierre pn = null)
    {
        var mapa = await RelojAsistencia.MapaAsync(db);
        // The reference date is the current date of the chosen work center, or the date from
        // MasAtrasada when no center is given. Comparing Sunday with it below means a week that
        // ends today or later cannot be closed.
        var hoy = (centro != null && centro > 0 ? mapa.Ahora(centro, null) : mapa.MasAtrasada(null)).Date;
        var s = new Semana { Lunes = lunes.ToString("yyyy-MM-dd"), Domingo = dom.ToString("yyyy-MM-dd") };
        s.Cfg = await CfgCierreAsync(db);

        // Exclusions are stored as keys built by RelojAsistencia.Clave from employee, date and
        // concept, so the local Excluida helper can rebuild the same key for each day and concept.
        foreach (var (cEx, pFin, tEx) in await RelojAsistencia.ExcluidasAsync(db, lunes, dom))
            s.Excluidas.Add(RelojAsistencia.ClaveExclusion(cEx, pFin, tEx));
        if (cierre && dom >= hoy)
            s.Bloqueos.Add($"El período llega hasta el {dom:yyyy-MM-dd}: la asistencia se puede cerrar a partir del {dom.AddDays(1):yyyy-MM-dd}.");
        // Each assignment tuple carries the employee id (Item1), the work center id (Item2), the
        // start date (Item3), an optional end date (Item4), and Item5, which is copied into the
        // row's Centro.
        var exps = await RelojAsistencia.ExpedientesAsync(db, lunes, dom);
        var alcance = await AlcanceAsync(db);
        // A null scope means no restriction. An empty scope filters everyone out and adds the
        // warning on the next line.
        if (alcance != null) exps = exps.Where(x => alcance.Contains(x.Item2)).ToList();
        if (alcance != null && alcance.Count == 0) s.Avisos.Add("Tu cuenta no tiene centros de trabajo en Acceso.");
        if (centro != null && centro > 0) exps = exps.Where(x => x.Item2 == centro).ToList();
        if (soloExp != null && soloExp > 0) exps = exps.Where(x => x.Item1 == soloExp).ToList();
        var cods = exps.Select(x => x.Item1).Distinct().ToList();
        // With nobody left, the week is returned with only its dates, configuration, exclusions
        // and any early blocker.
        if (cods.Count == 0) return s;
        var emps = await RelojAsistencia.EmpleadosAsync(db, cods);
        var tur = await RelojAsistencia.TurnosAsync(db, null);
        // Punches are loaded through four days after Sunday. Each day later keeps only the punches
        // inside its VentanaDia window, so a window that ends after Sunday still finds its
        // punches.
        var chk = await RelojAsistencia.ChecadasAsync(db, cods, lunes, dom.AddDays(4));
        var ctx = await ContextoDiaAsync(db, lunes, dom);
        await AgregarDeBritevexAsync(db, ctx, lunes, dom);
        var roles = await RelojAsistencia.RolesDescansoAsync(db, cods, lunes, dom);
        var turnosPeriodo = await RelojAsistencia.TurnosPeriodoAsync(db, cods, lunes, dom, false);
        DateTime? techoTurno = null;
        // Days before techoTurno are shown as outside attendance control. The configured
        // asistencia_inicio date wins; otherwise the date of the first recorded punch is used. If
        // neither exists, no day is cut off.
        if (DateTime.TryParse(await RelojAsistencia.ObtenerValorAsync(db, "asistencia_inicio"), out var fInicio))
            techoTurno = fInicio.Date;
        else
            techoTurno = (await RelojAsistencia.PrimeraChecadaAsync(db))?.Date;

        // Payroll is consulted only when closing. Otherwise indice stays a fresh IndiceNomina and
        // every check in the block below is skipped.
        var nomina = cierre ? await NominaAsync() : null;
        var indice = new IndiceNomina();
        if (cierre)
        {
            if (nomina == null || !nomina.Resolved)
                s.Bloqueos.Add("No se pudo resolver la base de nómina de la empresa: no se puede cerrar.");
            else
            {
                s.NominaDb = nomina.Db;
                using (var cn = new SqlConnection(nomina.ConnectionString))
                {
                    indice = await NominaVinculo.CargarAsync(cn);
                    foreach (var (clave, desc) in await RelojAsistencia.ConceptosAsync(cn))
                        s.Descripciones.TryAdd(clave.ToUpperInvariant(), desc);
                    foreach (var cpt in await RelojAsistencia.PercepcionesAsync(cn))
                        s.Percepciones.Add(cpt);
                    // When the holiday concept is configured as 12, payroll lacks 12 but has 11,
                    // the holiday concept switches to 11 for this week before the existence check
                    // below.
                    if (s.Cfg.CptFestivo == 12 && !s.Percepciones.Contains(12) && s.Percepciones.Contains(11))
                        s.Cfg.CptFestivo = 11;
                    // Every configured percepción with a positive number must exist in payroll, or
                    // a warning is added. Prima dominical is passed as 0 while inactive, so it is
                    // skipped.
                    foreach (var (cpt, nomCpt) in new[] { (s.Cfg.CptFestivo, "festivo"), (s.Cfg.CptDescanso, "descanso laborado"), (s.Cfg.CptVac, "vacaciones"), (s.Cfg.CptPrimaVac, "prima vacacional"), (s.Cfg.PrimaDomActivo ? s.Cfg.CptPrimaDom : 0, "prima dominical") })
                        if (cpt > 0 && !s.Percepciones.Contains(cpt))
                            s.Avisos.Add($"La percepción {cpt} de {nomCpt} no existe en la nómina: revisa la configuración del cierre.");

                    // An explicit period pn wins; otherwise the payroll period containing Monday
                    // is looked up. A number of 0 means none was found, and that blocks the close.
                    var (cpNum, cpEjercicio, cpIdTipo, cpTipo, cpIni, cpFin) = pn != null
                        ? (pn.Numero, pn.Ejercicio, pn.IdTipo, pn.Tipo, pn.Ini, pn.Fin)
                        : await RelojAsistencia.PeriodoEnDiaAsync(cn, lunes);
                    if (cpNum == 0)
                        s.Bloqueos.Add($"La semana no está en los períodos de {nomina.Db} para el {lunes:yyyy-MM-dd}: crea esa fila antes de cerrar.");
                    else
                    {
                        s.Periodo = cpNum; s.Ejercicio = cpEjercicio; s.IdTipoPeriodo = cpIdTipo; s.TipoPeriodo = cpTipo;
                        s.PeriodoFechas = $"{cpIni:yyyy-MM-dd}–{cpFin:yyyy-MM-dd}";
                        // A period that does not match Monday to Sunday exactly is only a warning,
                        // not a blocker.
                        if (cpIni.Date != lunes || cpFin.Date != dom)
                            s.Avisos.Add($"El período {cpNum} es del {cpIni:yyyy-MM-dd} al {cpFin:yyyy-MM-dd} y la semana queda dentro de él tomando solo sus días en la exportación.");
                    }
                    // Missing attendance mnemos only warn. A missing FALT falls back to TD0016,
                    // and only the absence of both is announced as blocking.
                    foreach (var mnemo in MnemosNecesarios.Concat(AsistenciaCalculo.TiposJustificante.Keys))
                        if (!s.Descripciones.ContainsKey(mnemo)) s.Avisos.Add($"Mnemo de asistencia {mnemo} no está en Nomina1.conceptos: se alerta, no se bloquea.");
                    if (!s.Descripciones.ContainsKey("FALT") && !s.Descripciones.ContainsKey("TD0016"))
                        s.Bloqueos.Add("No existe el concepto FALT ni TD0016 en Nomina1.conceptos: el cierre se bloqueará.");
                    else if (!s.Descripciones.ContainsKey("FALT"))
                        s.Avisos.Add("Esta empresa no usa el concepto de falta 'FALT' de Nomina1: la exportación usará 'TD0016' por automático (tareas programadas) — funciona igual.");
                    // When early-leave or meal-excess deductions are active, their configured keys
                    // must exist among the payroll concepts; a missing key blocks the close.
                    foreach (var (act, cl, nom) in new[] { (s.Cfg.SalAntActivo, s.Cfg.SalAntClave, "salida antes"), (s.Cfg.ExcComActivo, s.Cfg.ExcComClave, "exceso de comida") })
                        if (act && !s.Descripciones.ContainsKey(cl))
                            s.Bloqueos.Add($"El mnemo {cl} de {nom} no está en Nomina1.conceptos: el cierre se bloqueará. Crea el concepto o desactiva esa concepto.");
                }
            }
        }

        // Counts skipped employees by payroll period type; the total feeds the warning near the
        // end.
        var maq = new Dictionary<int, int>();
        // Punches and justifications are grouped by employee once, so each day scans only that
        // employee's entries.
        var chkEx = chk.ToLookup(x => x.ExpedienteId);
        var jEx = ctx.Justificantes.ToLookup(j => j.ExpedienteId);

        foreach (var e in emps)
        {
            var fila = new FilaSemana { Id = e.Id, Nombre = e.NombreCompleto ?? "", Puesto = e.Puesto, SalarioDiario = e.SalarioDiario ?? 0m, CodigoExpediente = e.CodigoNomina };
            // Resolver receives the expediente code and the identity fields and returns the
            // payroll code plus an optional warning text.
            var (codigo, _, avisoCod) = NominaVinculo.Resolver(indice, e.CodigoNomina, e.Nss, e.Curp, e.Rfc);
            fila.Codigo = codigo;
            // When closing, an employee whose payroll period type differs from the week's period
            // gets no row at all: they are counted in maq and skipped.
            if (cierre && s.IdTipoPeriodo > 0 && codigo != null && indice.TiposPeriodo.TryGetValue(codigo, out var tipoCod) && tipoCod != s.IdTipoPeriodo)
            { maq[tipoCod] = maq.GetValueOrDefault(tipoCod) + 1; continue; }
            // A positive payroll salary replaces the expediente's daily salary. That salary
            // otherwise defaults to 0, which would zero every money estimate.
            if (codigo != null && indice.Sueldos.TryGetValue(codigo, out var sueldo) && sueldo > 0m) fila.SalarioDiario = sueldo;
            // These messages are added only when payroll resolved, so they never appear outside a
            // close.
            if (avisoCod != null) { if (nomina?.Resolved ?? false) s.Avisos.Add($"{fila.Nombre}: {avisoCod}"); }
            if (fila.Codigo == null) { if (nomina?.Resolved ?? false) s.Bloqueos.Add($"{fila.Nombre}: no tengo su número de nómina en {nomina.Db}."); }
            // donDia accumulates authorized overtime minutes across the week for the HE2/HE3
            // split; donPend counts days with an entry and no exit.
            int donDia = 0, donPend = 0;
            for (var d = lunes; d <= dom; d = d.AddDays(1))
            {
                bool Excluida(string clave) => s.Excluidas.Contains(RelojAsistencia.ClaveExclusion(e.Id, d, clave));

                // The overtime running total restarts whenever the loop reaches a Monday.
                if (d.DayOfWeek == DayOfWeek.Monday) donDia = 0;
                var celda = new Celda { Fecha = d.ToString("yyyy-MM-dd") };
                fila.Dias.Add(celda);
                // The first assignment covering d decides the day. An end date of null covers all
                // later days, and no match leaves Item1 at 0.
                var asig = exps.FirstOrDefault(x => x.Item1 == e.Id && x.Item3.Date <= d && (x.Item4 == null || x.Item4.Value.Date >= d));
                // Active means not before the hire date, and either status "A" or a termination
                // date on or after d. For example, a leaver dated Wednesday is active Monday to
                // Wednesday only.
                var activo = !(e.FechaIngreso is not null && e.FechaIngreso.Value.Date > d)
                             && (e.Estatus == "A" || (e.FechaBaja is not null && e.FechaBaja.Value.Date >= d));
                if (asig.Item1 == 0 || !activo)
                { celda.Codigo = ""; celda.Clase = "asis-cel-na"; celda.Texto = !activo ? "Empleado no perteneciente" : "Sin centro de trabajo asignado"; continue; }
                if (techoTurno != null && d < techoTurno)
                { celda.Codigo = ""; celda.Clase = "asis-cel-na"; celda.Texto = "Antes del inicio del control de asistencia"; continue; }
                // The row keeps the center of its first valid day.
                fila.Centro ??= asig.Item5;
                // Time is read from the assigned center's clock, so "today" and "future" are
                // decided per center.
                var hc = mapa.Ahora(asig.Item2, null);
                var hoyC = hc.Date;
                var tid = RelojAsistencia.TurnoDelDia(turnosPeriodo, e.Id, d, e.TurnoId);
                // The shift is the one TurnoDelDia gives for this date, or else the
                // earliest-starting shift of the assigned center. Rest roles then adjust it for
                // the date; a null sab means no shift, which is treated as a working day further
                // down.
                var tur0 = (tid is not null && tid.Value > 0 ? tur.FirstOrDefault(z => z.Id == tid.Value) : null)
                           ?? tur.Where(z => z.CentroTrabajoId == asig.Item2).OrderBy(z => z.HoraEntrada).FirstOrDefault();
                var sab = RelojAsistencia.ConRolDescanso(tur0, roles, e.Id)?.EnFecha(d, tur);
                fila.Turno ??= sab is null ? null : $"{sab.HoraEntrada:hh\\:mm}–{sab.HoraSalida:hh\\:mm}";
                // Days after the center's today get an empty future cell, and nothing else is
                // checked for them.
                if (d > hoyC) { celda.Codigo = ""; celda.Clase = "asis-cel-futuro"; continue; }
                var (ini, fin) = RelojAsistencia.VentanaDia(d, sab);
                var ch = chkEx[e.Id].Where(x => x.FechaHora >= ini && x.FechaHora < fin).ToList();
                // Only the first justification covering d is used.
                var jus = jEx[e.Id].FirstOrDefault(j => j.Inicio.Date <= d && d <= j.Fin.Date);
                var festNom = ctx.Festivos.GetValueOrDefault(d);
                var par = RelojAsistencia.InterpretarDia(d, sab, ch, hc, jus?.Tipo, festNom, ctx.HeMinimo, ctx.HeBloque);
                bool pendienteJus = false;
                // A justification on a day with an entry punch is resolved by VerJustificacion.
                // "incidencia" reinterprets the day as if unjustified and notes the type; "omitir"
                // keeps the justified reading; any other value marks it pending, which later
                // appends "?" and, when closing, blocks.
                if (jus is not null && par.Estado == "justificada" && par.Entrada is not null)
                {
                    var verJus = ctx.VerJustificacion(e.Id, d);
                    var tipoMnElig = AsistenciaCalculo.TiposJustificante.GetValueOrDefault(jus.Tipo, jus.Tipo).ToLowerInvariant();
                    if (verJus == "incidencia")
                    {
                        par = RelojAsistencia.InterpretarDia(d, sab, ch, hc, null, festNom, ctx.HeMinimo, ctx.HeBloque);
                        par.Texto += $" · {tipoMnElig}";
                        // Id -1 marks an unlinked justification: it shows in this view but never
                        // gets a payroll line in the switch below.
                        if (jus.Id == IdOrigenBritevex) s.Avisos.Add($"{fila.Nombre} · {d:yyyy-MM-dd}: «{tipoMnElig}» solo en esta vista (sin ID, tipo sin vincular): no cuenta en reportes hasta vincularlo y sincronizar.");
                    }
                    else if (verJus != "omitir")
                    {
                        pendienteJus = true;
                        if (cierre) s.Bloqueos.Add($"{fila.Nombre} · {d:yyyy-MM-dd}: justificante «{tipoMnElig}» con checadas pendiente de revisar: resuélvelo antes de cerrar.");
                    }
                }
                celda.Entrada = par.Entrada?.ToString(@"HH\:mm\:ss");
                celda.Comida = par.Comida?.ToString(@"HH\:mm\:ss");
                celda.Regreso = par.Regreso?.ToString(@"HH\:mm\:ss");
                celda.Salida = par.Salida?.ToString(@"HH\:mm\:ss");
                celda.Horas = par.Horas; celda.Texto = par.Texto;
                var notaTurno = RelojAsistencia.NotaTurno(turnosPeriodo, e.Id, d);
                if (notaTurno != null) celda.Texto += $" · {notaTurno}";
                // Justifications still awaiting approval add a blocker whether or not this is a
                // close, unless DeBritevex reports the day.
                if (!DeBritevex(ctx, e.Id, d) && jEx[e.Id].Any(j => j.Pendiente && j.Inicio.Date <= d && d <= j.Fin.Date))
                {
                    celda.NoEsAusencia = true;
                    s.Bloqueos.Add($"{fila.Nombre} · {d:yyyy-MM-dd}: justificante pendiente de aprobación: apruébalo o recházalo antes de cerrar.");
                }
                if (ch.Any(x => x.Estado == "invalida"))
                    s.Bloqueos.Add($"{fila.Nombre} · {d:yyyy-MM-dd}: checada(s) inválida(s) por revisar antes de cerrar.");

                var labora = sab == null || sab.Labora(d);
                var minutos = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
                var estado = par.Estado;
                // sinSalida is a past day read as complete or late but with no exit punch;
                // incompleta is a past day that InterpretarDia already called incomplete. Cells
                // for today are left alone in both cases.
                var sinSalida = par.Entrada is not null && par.Salida is null && d < hoyC && (estado == "completa" || estado == "retardo");
                var incompleta = estado == "incompleta" && d < hoyC;
                bool marcarIncompleta = false;
                // IncompletaModo "falta" turns both cases into an absence. "asistencia" turns
                // incompleta into completa and leaves sinSalida as read. Any other mode flags
                // sinSalida for clarification and counts it in donPend, which gives one blocker
                // per employee after the loop; incompleta blocks per day.
                if (sinSalida || incompleta)
                {
                    if (s.Cfg.IncompletaModo == "falta")
                    {
                        estado = "falta";
                        celda.NoEsAusencia = true;
                        celda.Texto = (sinSalida ? "Entrada sin salida" : par.Texto) + " · cuenta como falta";
                    }
                    else if (s.Cfg.IncompletaModo == "asistencia")
                    {
                        if (incompleta) { estado = "completa"; celda.Texto = par.Texto + " · se toma como asistencia"; }
                    }
                    else if (sinSalida)
                    {
                        donPend++;
                        celda.PorAclarar = true;
                        marcarIncompleta = true;
                        // Avoids doubling the separator when the text already ends in an ellipsis.
                        celda.Texto += (celda.Texto ?? "").EndsWith("…") ? " sin salida" : " · sin salida";
                    }
                    else
                    {
                        celda.PorAclarar = true;
                        s.Bloqueos.Add($"{fila.Nombre} · {d:yyyy-MM-dd}: checadas incompletas: complétalas antes de cerrar.");
                    }
                }
                // Handles a worked rest day or holiday that lacks either punch, unless it is
                // excluded or the mode is "asistencia". With "falta" it reverts to a plain rest
                // day or holiday and is not paid; otherwise it becomes laborado_parcial and
                // blocks.
                if ((estado == "descanso_trabajado" || estado == "festivo_trabajado") && d < hoyC
                    && !(par.Entrada is not null && par.Salida is not null))
                {
                    if (!Excluida(estado == "descanso_trabajado" ? "TD0015" : "TD0016") && s.Cfg.IncompletaModo != "asistencia")
                    {
                        var nombreDia = estado == "descanso_trabajado" ? "descanso" : "festivo";
                        var falta = par.Entrada is not null ? "salida" : "entrada";
                        if (s.Cfg.IncompletaModo == "falta")
                        {
                            estado = estado == "descanso_trabajado" ? "descanso" : "festivo";
                            celda.Texto += $" · sin {falta}: no se paga";
                        }
                        else
                        {
                            estado = "laborado_parcial";
                            celda.Texto += $" · sin {falta}: por aclarar";
                            s.Bloqueos.Add($"{fila.Nombre} · {d:yyyy-MM-dd}: {nombreDia} laborado sin {falta}: complétalo antes de cerrar.");
                        }
                    }
                }

                // Maps the final state to a cell code and CSS class, and adds payroll lines
                // (concept, quantity, date) and incidence counts. Excluded concepts get a "*" code
                // and no line.
                switch (estado)
                {
                    case "laborado_parcial":
                        celda.Codigo = "?"; celda.Clase = "asis-cel-aclarar"; celda.PorAclarar = true;
                        break;
                    case "justificada":
                        // A justification shows its code only on a working, non-holiday day: VAC
                        // becomes V, INC becomes I, types longer than three characters become J,
                        // and shorter ones show as themselves. On rest days or holidays it shows
                        // as D or FE and books nothing.
                        if (labora && festNom == null)
                        {
                            celda.Codigo = jus.Tipo == "VAC" ? "V" : jus.Tipo == "INC" ? "I" : jus.Tipo.Length > 3 ? "J" : jus.Tipo;
                            celda.Clase = "asis-cel-just";
                            if (jus.Id == IdOrigenBritevex) celda.Texto += " · sin vincular";
                            else fila.Lineas.Add((jus.Tipo, 1m, d));
                            fila.Incidencias[jus.Tipo] = fila.Incidencias.GetValueOrDefault(jus.Tipo) + 1;
                            break;
                        }
                        celda.Codigo = festNom != null ? "FE" : "D"; celda.Clase = "asis-cel-descanso";
                        break;
                    case "completa":
                        celda.Codigo = "A"; celda.Clase = "asis-cel-ok";
                        break;
                    case "retardo":
                        // The code carries the minutes, e.g. 12 minutes late gives "R12". The
                        // minutes always count in the row totals, but become a RET line only when
                        // RetDescuenta is on.
                        celda.Codigo = "R" + par.RetardoMin;
                        celda.Clase = "asis-cel-retardo";
                        if (Excluida("RET")) { celda.Codigo += "*"; celda.Texto += " · retardo excluido"; break; }
                        fila.Retardos++;
                        fila.RetardoMin += par.RetardoMin;
                        if (s.Cfg.RetDescuenta) minutos["RET"] = minutos.GetValueOrDefault("RET") + par.RetardoMin;
                        break;
                    case "falta":
                    // "sin_checar" counts as an absence just like "falta": one FALT day line each.
                    case "sin_checar":
                        if (Excluida("FALT")) { celda.Codigo = "F*"; celda.Clase = "asis-cel-descanso"; celda.Texto += " · falta excluida"; break; }
                        celda.Codigo = "F"; celda.Clase = "asis-cel-falta";
                        fila.Faltas++;
                        fila.Lineas.Add(("FALT", 1m, d));
                        fila.Incidencias["FALT"] = fila.Incidencias.GetValueOrDefault("FALT") + 1;
                        break;
                    case "en_proceso":
                        celda.Codigo = ""; celda.Clase = "asis-cel-futuro";
                        break;
                    case "invalida":
                    case "incompleta":
                        celda.Codigo = "?"; celda.Clase = "asis-cel-aclarar";
                        break;
                    case "descanso":
                        celda.Codigo = "D"; celda.Clase = "asis-cel-descanso";
                        break;
                    case "descanso_trabajado":
                        if (Excluida("TD0015")) { celda.Codigo = "DT*"; celda.Clase = "asis-cel-extra"; celda.Texto += " · excluido"; break; }
                        celda.Codigo = "DT"; celda.Clase = "asis-cel-extra";
                        fila.Lineas.Add(("TD0015", 1m, d));
                        fila.Incidencias["TD0015"] = fila.Incidencias.GetValueOrDefault("TD0015") + 1;
                        break;
                    case "festivo":
                        celda.Codigo = "FE"; celda.Clase = "asis-cel-descanso";
                        break;
                    case "festivo_trabajado":
                        if (Excluida("TD0016")) { celda.Codigo = "FT*"; celda.Clase = "asis-cel-extra"; celda.Texto += " · excluido"; break; }
                        celda.Codigo = "FT"; celda.Clase = "asis-cel-extra";
                        fila.Lineas.Add(("TD0016", 1m, d));
                        fila.Incidencias["TD0016"] = fila.Incidencias.GetValueOrDefault("TD0016") + 1;
                        break;
                    default:
                        celda.Codigo = "¿?"; celda.Clase = "asis-cel-aclarar";
                        break;
                }

                // Early leave and meal excess are checked only on attended days not awaiting
                // justification review, and only when the minutes strictly exceed the tolerance.
                // The full minutes are booked, not the part above tolerance: with tolerance 10 and
                // 15 minutes early, "A" becomes "AS" and 15 minutes go under SalAntClave.
                if ((estado == "completa" || estado == "retardo") && !pendienteJus)
                {
                    if (s.Cfg.SalAntActivo && par.SalidaAntesMin > s.Cfg.SalAntTol && !Excluida(s.Cfg.SalAntClave))
                    {
                        fila.SalidasAnt++;
                        fila.SalidaAntMin += par.SalidaAntesMin;
                        celda.Codigo += "S";
                        if (celda.Clase == "asis-cel-ok") celda.Clase = "asis-cel-retardo";
                        minutos[s.Cfg.SalAntClave] = minutos.GetValueOrDefault(s.Cfg.SalAntClave) + par.SalidaAntesMin;
                    }
                    if (s.Cfg.ExcComActivo && par.ExcesoComidaMin > s.Cfg.ExcComTol && !Excluida(s.Cfg.ExcComClave))
                    {
                        fila.ExcesosComida++;
                        fila.ExcesoComidaMin += par.ExcesoComidaMin;
                        celda.Codigo += "C";
                        if (celda.Clase == "asis-cel-ok") celda.Clase = "asis-cel-retardo";
                        celda.Texto += $" · comida excedida {par.ExcesoComidaMin} min";
                        minutos[s.Cfg.ExcComClave] = minutos.GetValueOrDefault(s.Cfg.ExcComClave) + par.ExcesoComidaMin;
                    }
                }
                // Sunday counts toward the premium when a worked state has both punches, or the
                // mode is "asistencia". A worked rest day or holiday that is itself excluded gets
                // none, and a PDOM exclusion skips it. Domingos counts even while the premium is
                // off, which feeds the warning after the loop.
                if (d.DayOfWeek == DayOfWeek.Sunday && !pendienteJus
                    && (estado == "completa" || estado == "retardo" || estado == "descanso_trabajado" || estado == "festivo_trabajado")
                    && ((par.Entrada is not null && par.Salida is not null) || s.Cfg.IncompletaModo == "asistencia"))
                {
                    if (!(estado == "descanso_trabajado" && Excluida("TD0015")) && !(estado == "festivo_trabajado" && Excluida("TD0016")))
                    {
                        if (Excluida("PDOM"))
                        {
                            if (s.Cfg.PrimaDomActivo) celda.Texto += " · prima dominical excluida";
                        }
                        else
                        {
                            fila.Domingos++;
                            fila.DiasPrimaDom.Add(celda.Fecha);
                            if (s.Cfg.PrimaDomActivo) celda.Texto += " · prima dominical";
                        }
                    }
                }
                // The day's collected minutes become one line per key, skipping zeros.
                foreach (var (clave, min) in minutos)
                    if (min > 0) fila.Lineas.Add((clave, min, d));
                minutos.Clear();
                // Pending review overrides the cell class and appends "?" to whatever code was
                // set, e.g. "A?" or "R12?".
                if (pendienteJus)
                {
                    celda.Codigo += "?";
                    celda.Clase = "asis-cel-aclarar";
                    celda.PorAclarar = true;
                    celda.Texto += " · justificante por revisar";
                }
                if (marcarIncompleta && !pendienteJus)
                {
                    celda.Codigo += "?";
                    celda.Clase = "asis-cel-aclarar";
                }
                // This warning repeats for each such day; the deduplication at the end collapses
                // it.
                if (par.Estado == "sin_turno" && ch.Count > 0)
                    s.Avisos.Add(fila.Nombre + ": hay checadas en un día sin turno asignado.");
                // Overtime minutes from the interpretation need a record. No record blocks the
                // close, whether or not closing, and shows as pending minutes. An authorized
                // record books its authorized minutes; any other state books nothing.
                if (par.ExtraMin > 0)
                {
                    var he = ctx.HorasExtra.FirstOrDefault(x => x.ExpedienteId == e.Id && x.Fecha.Date == d);
                    if (he == null)
                    {
                        s.Bloqueos.Add($"{fila.Nombre} · {d:yyyy-MM-dd}: tiempo extra sin autorizar: autorízalo o recházalo antes de cerrar.");
                        celda.HePendienteMin = par.ExtraMin;
                    }
                    else if (he.Estado == "autorizada" && he.MinutosAutorizados > 0)
                    {
                        celda.HeMin = he.MinutosAutorizados;
                        // Authorized minutes fill HE2 until the week's running total reaches 540,
                        // and the rest go to HE3. For example, with donDia at 480 and 120
                        // authorized, HE2 gets 60 and HE3 gets 60, and donDia becomes 600; on
                        // later days every authorized minute goes to HE3.
                        var dobles = Math.Max(0, Math.Min(he.MinutosAutorizados, 540 - donDia));
                        var triples = he.MinutosAutorizados - dobles;
                        donDia += he.MinutosAutorizados;
                        if (dobles > 0 && !Excluida("HE2"))
                        {
                            fila.He2Min += dobles;
                            fila.Lineas.Add(("HE2", dobles, d));
                        }
                        if (triples > 0 && !Excluida("HE3"))
                        {
                            fila.He3Min += triples;
                            fila.Lineas.Add(("HE3", triples, d));
                        }
                    }
                }
            }
            if (donPend > 0)
                s.Bloqueos.Add($"{fila.Nombre}: {donPend} día(s) con entrada sin salida: captúralos o define cómo tratar las incompletas antes de cerrar.");
            if (cierre && s.Cfg.PuntActivo)
            {
                // Punctuality holds while late arrivals do not exceed the tolerance; with a
                // tolerance of 2, three late arrivals lose it.
                fila.Puntualidad = fila.Retardos <= s.Cfg.PuntTolerancia;
                if (fila.Puntualidad == false) fila.MotivoPuntualidad = fila.Retardos.ToString() + " retardo(s)";
                fila.MontoPuntualidad = s.Cfg.MontoPunt(fila);
            }
            if (cierre && s.Cfg.AsisActivo)
            {
                // The bonus is lost if any booked concept makes QuitaAsistencia true. The reason
                // lists each distinct concept, named through TiposJustificante, with FALT shown as
                // "falta" and unknown keys as they are.
                var pierdeAsis = fila.Lineas.Where(l => s.Cfg.QuitaAsistencia(l.Item1)).Select(l => l.Item1).Distinct().ToList();
                fila.Asistencia = pierdeAsis.Count == 0;
                if (!fila.Asistencia.Value)
                    fila.MotivoAsistencia = string.Join(", ", pierdeAsis.Select(m => AsistenciaCalculo.TiposJustificante.GetValueOrDefault(m, m == "FALT" ? "falta" : m)));
                fila.MontoAsistencia = s.Cfg.MontoAsis(fila);
            }
            if (cierre && s.Cfg.DespActivo)
            {
                // Same rule as the attendance bonus, using QuitaDespensa and MontoDesp.
                var pierdeDesp = fila.Lineas.Where(l => s.Cfg.QuitaDespensa(l.Item1)).Select(l => l.Item1).Distinct().ToList();
                fila.Despensa = pierdeDesp.Count == 0;
                if (!fila.Despensa.Value)
                    fila.MotivoDespensa = string.Join(", ", pierdeDesp.Select(m => AsistenciaCalculo.TiposJustificante.GetValueOrDefault(m, m == "FALT" ? "falta" : m)));
                fila.MontoDespensa = s.Cfg.MontoDesp(fila);
            }
            // The estimate is the days from FALT, PSG or INC lines times daily salary times 7/6,
            // plus late minutes (only if RetDescuenta), early-leave and meal-excess minutes at
            // salary/8 per hour, plus any lost bonuses. With salary 300, one absence and 30 early
            // minutes: 350 + 0.5 × 37.5 = 368.75. The bonus flags stay null outside a close, so
            // those terms add 0.
            var diasDescuento = fila.Lineas.Where(l => l.Item1 == "FALT" || l.Item1 == "PSG" || l.Item1 == "INC").Sum(l => l.Item2);
            fila.DescuentoEstimado = Math.Round(
                diasDescuento * fila.SalarioDiario * (7m / 6m)
                + (s.Cfg.RetDescuenta ? fila.RetardoMin / 60m * fila.SalarioDiario / 8m : 0m)
                + (fila.SalidaAntMin + fila.ExcesoComidaMin) / 60m * fila.SalarioDiario / 8m
                + (fila.Puntualidad == false ? s.Cfg.MontoPunt(fila) : 0m)
                + (fila.Asistencia == false ? s.Cfg.MontoAsis(fila) : 0m)
                + (fila.Despensa == false ? s.Cfg.MontoDesp(fila) : 0m), 2);
            s.Filas.Add(fila);
        }
        if (maq.Count > 0) s.Avisos.Add($"{maq.Values.Sum()} persona(s) con período de nómina «Máquina» en el control de asistencia: el cierre semanal las excluye (déjalas fuera en el programador y manda su asistencia por su cuenta).");
        // The despensa check runs only if payroll percepciones were loaded, so an empty list (not
        // closing, or payroll unresolved) skips it.
        if (cierre && s.Cfg.DespActivo && s.Percepciones.Count > 0 && !s.Percepciones.Contains(s.Cfg.DespConcepto))
            s.Bloqueos.Add($"La percepción {s.Cfg.DespConcepto} de despensa no existe en la nómina: corrige la configuración antes de cerrar.");
        var conDomingos = s.Filas.Count(x => x.Domingos > 0);
        // Domingos is counted even while the premium is off, so this warning can fire outside a
        // close too.
        if (conDomingos > 0 && !s.Cfg.PrimaDomActivo)
            s.Avisos.Add($"{conDomingos} persona(s) trabajaron en domingo y la prima dominical está desactivada.");
        if (cierre && s.Cfg.AsisActivo && s.Cfg.AsisConcepto == null)
            s.Bloqueos.Add("El bono de asistencia está activo pero no tiene concepto de nómina: configúralo antes de cerrar.");
        // Many messages are built per day or per employee and can repeat word for word; duplicates
        // are removed before returning.
        s.Bloqueos = s.Bloqueos.Distinct().ToList();
        s.Avisos = s.Avisos.Distinct().ToList();

        return s;
    }
}
