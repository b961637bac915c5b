/*
 * Computes each employee's bonus and vacation figures for one calendar year from an employee
 * record list, movement records and payroll perceptions, all read through one SQL connection
 * without writing anything. CalcularAsync loads everything up front into dictionaries keyed by
 * CURP or NSS, then walks the records once. For each record it builds the worked periods, derives
 * the days worked, compares owed against paid amounts, and appends text notes to Observaciones.
 * The static helpers count days, round amounts and format dates for those notes.
 */
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Nomina.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios
{
    /// <summary>
    /// Calcula las prestaciones (aguinaldo y vacaciones) de los empleados de un año:
    ///   • periodos trabajados a partir de los movimientos (alta/baja), completados con
    ///     los días pagados en nómina que no cubre ningún movimiento
    ///   • aguinaldo = SD × 15 × días trabajados / 365, contra lo pagado en nómina
    ///   • vacaciones según antigüedad, tomadas, saldo, proporcional y finiquito
    /// Solo lectura — no escribe en BD.
    /// </summary>
    public sealed class PrestacionesService
    {
        /// <summary>
        /// Supplies the connection string opened once per CalcularAsync call.
        /// </summary>
        private readonly IPersonalConnectionAccessor _cs;
        private readonly Microsoft.Extensions.Logging.ILogger<PrestacionesService> _log;

        public PrestacionesService(IPersonalConnectionAccessor cs, Microsoft.Extensions.Logging.ILogger<PrestacionesService> log)
        {
            _cs  = cs;
            _log = log;
        }

        /// <summary>Días de vacaciones que corresponden a un año de servicio.</summary>
        public static int DiasVacaciones(int anioServicio)
            => QuareNo.Motor.Fiscal.VacacionesLft.Dias(anioServicio);

        /// <summary>
        /// Counts both ends inclusively, so 1 Jan to 31 Jan gives 31, and a same-day period gives
        /// 1.
        /// </summary>
        private static int DiasAnioNatural(DateTime a, DateTime b)
            => (int)(b.Date - a.Date).TotalDays + 1;

        /// <summary>
        /// Rounds half away from zero, so 2.345 becomes 2.35 rather than the banker's 2.34.
        /// </summary>
        private static decimal Redondear2(decimal v)
            => Math.Round(v, 2, MidpointRounding.AwayFromZero);

        /// <summary>
        /// Formats dates for the Periodos strings and the Observaciones text.
        /// </summary>
        private static string F(DateTime d)
            => d.ToString("dd/MM/yyyy", Inv);

        // ── Entry point ──────────────────────────────────────────────────

        /// <summary>
        /// Calcula las prestaciones de los empleados del año indicado y devuelve también
        /// la fecha de la última constancia registrada.
        /// </summary>
        public async Task<(List<PrestacionEmpleado> Empleados, DateTime? UltimaConstancia)> CalcularAsync(int anio)
        {
            var y0   = new DateTime(anio, 1, 1);
            var y1   = new DateTime(anio, 12, 31);
            var hoy  = DateTime.Today;
            // Exento de aguinaldo: 30 UMA.
            var exentoAguinaldo = Redondear2(Uma2026 * 30m);

            using var con = new SqlConnection(_cs.GetConexionIBC());
            await con.OpenAsync();

            // A null or any value other than 1 returns an empty list and no constancia date,
            // before any other query runs.
            if ((await PrestacionesDatos.HayExpedientesAsync(con)).GetValueOrDefault() != 1)
                return (new List<PrestacionEmpleado>(), null);

            // ── Q0: expediente ────────────────────────────────────────
            var expediente = (await PrestacionesDatos.ExpedientesAsync(con)).ToList();

            // These stay empty when payroll is unavailable, so every active employee then gets the
            // "no receipts" note and zero paid amounts.
            var percepciones        = new List<PrestacionPercepcionFila>();
            var ultimoReciboPorCurp = new Dictionary<string, DateTime>();
            DateTime? ultimaConstancia = null;

            if ((await PrestacionesDatos.HayRecibosCfdiAsync(con)).GetValueOrDefault() == 1)
            {
                // ── Q1: percepciones de aguinaldo y vacaciones ────────────
                var conTipoNomina = await PrestacionesDatos.NominaTieneTipoNominaAsync(con);
                percepciones = (await PrestacionesDatos.PercepcionesAsync(con, conTipoNomina)).ToList();

                foreach (var (curp, fecha) in await PrestacionesDatos.UltimoReciboPorCurpAsync(con))
                    ultimoReciboPorCurp[curp] = fecha;

                ultimaConstancia = await PrestacionesDatos.UltimaDescargaAsync(con);
            }

            // ── Días pagados en nómina por CURP (intervalos dentro del año) ──
            var diasPagadosPorCurp = new Dictionary<string, List<(DateTime Desde, DateTime Hasta)>>();
            if ((await PrestacionesDatos.HayRecibosCfdiAsync(con)).GetValueOrDefault() == 1)
            {
                foreach (var (curp, fecha, dias) in await PrestacionesDatos.DiasPagadosAsync(con, y0, y1))
                {
                    // Each payment is taken to cover the days ending on its date. For example, a
                    // payment dated 15 Mar for 14.5 days rounds up to 15 and covers 1 Mar to 15
                    // Mar.
                    var desde = fecha.Date.AddDays(-(double)Math.Ceiling(dias) + 1);
                    if (!diasPagadosPorCurp.TryGetValue(curp, out var lista))
                        lista = diasPagadosPorCurp[curp] = new List<(DateTime Desde, DateTime Hasta)>();
                    // Start dates before 1 Jan are clipped to the year start. The end date is
                    // never clipped because the query is already bounded by y0 and y1.
                    lista.Add((desde < y0 ? y0 : desde, fecha.Date));
                }
            }

            var percepcionesPorCurp = percepciones
                .GroupBy(p => p.Curp)
                .ToDictionary(g => g.Key, g => g.ToList());

            // ── Movimientos: no rechazados y con fecha, por NSS ───────
            var movimientosPorNss = new Dictionary<string, List<MovimientoConstancia>>();
            // If the movements query fails, the dictionary stays empty, so every employee falls
            // back to the hire-date branch below.
            try
            {
                var movimientos = await PrestacionesDatos.MovimientosAsync(con);
                // Within one date, ALTA sorts before MODIFICACION and both sort before anything
                // else. A same-day hire and termination therefore opens and then closes a one-day
                // period.
                movimientosPorNss = movimientos
                    .Where(m => !m.Rechazado && m.Fecha.HasValue)
                    .GroupBy(m => m.Nss)
                    .ToDictionary(
                        g => g.Key,
                        g => g.OrderBy(m => m.Fecha)
                              .ThenBy(m => m.Tipo switch
                              {
                                  "ALTA"         => 0,
                                  "MODIFICACION" => 1,
                                  _              => 2,
                              })
                              .ToList()
                    );
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "No se pudieron cargar los movimientos; los periodos se toman de la fecha de ingreso.");
            }

            var resultado = new List<PrestacionEmpleado>();

            foreach (var e in expediente)
            {
                // Terminated employees count only when their termination date falls inside the
                // year. Active employees are skipped only when hired after year end, so a null
                // hire date still passes.
                bool esBaja = e.Estatus == "BAJA";
                if (esBaja)
                {
                    // Solo bajas dentro del año consultado
                    if (!e.FechaBaja.HasValue) continue;
                    if (e.FechaBaja < y0) continue;
                    if (e.FechaBaja > y1) continue;
                }
                if (!esBaja)
                {
                    if (e.FechaIngreso > y1) continue;
                }

                // ── Construir objeto base ─────────────────────────
                var item = new PrestacionEmpleado
                {
                    Id = e.Id,
                    Nombre = e.NombreCompleto,
                    Puesto = e.Puesto ?? "",
                    Nss = e.Nss ?? "",
                    Estatus = e.Estatus,
                    Ingreso = e.FechaIngreso,
                    Baja = e.FechaBaja,
                    SalarioDiario = e.SalarioDiario ?? 0m,
                };
                var sd = item.SalarioDiario;

                // NSS is trimmed before lookup, while CURP is used as stored for the perception,
                // receipt and paid-day lookups.
                var movs = !string.IsNullOrWhiteSpace(e.Nss) && movimientosPorNss.TryGetValue(e.Nss.Trim(), out var m1)
                         ? m1 : new List<MovimientoConstancia>();
                var percs = !string.IsNullOrWhiteSpace(e.Curp) && percepcionesPorCurp.TryGetValue(e.Curp, out var p1)
                          ? p1 : new List<PrestacionPercepcionFila>();
                if (!string.IsNullOrWhiteSpace(e.Curp) && ultimoReciboPorCurp.TryGetValue(e.Curp, out var ultimoRecibo))
                    item.UltimoRecibo = ultimoRecibo;

                // ── Periodos trabajados en el año ─────────────────
                var periodos = new List<(DateTime Desde, DateTime Hasta)>();
                if (movs.Count > 0)
                {
                    item.FuentePeriodos = "MOVIMIENTOS";
                    // The last ALTA or BAJA before the year decides whether a period is already
                    // open on 1 Jan. With no earlier movement at all, a hire date before the year
                    // also opens it.
                    var previo = movs.LastOrDefault(m => m.Fecha < y0 && m.Tipo != "MODIFICACION");
                    DateTime? abierto = (previo != null && previo.Tipo == "ALTA") || (previo == null && e.FechaIngreso < y0)
                                      ? y0 : null;

                    // An ALTA while a period is open, or a BAJA while none is open, is ignored.
                    // Periods therefore never overlap.
                    foreach (var m in movs.Where(m => m.Fecha >= y0 && m.Fecha <= y1))
                    {
                        if (m.Tipo == "ALTA" && !abierto.HasValue)
                        {
                            abierto = m.Fecha!.Value.Date;
                        }
                        else if (m.Tipo == "BAJA" && abierto.HasValue)
                        {
                            periodos.Add((abierto.Value, m.Fecha!.Value.Date));
                            abierto = null;
                        }
                    }
                    // A period still open after the last movement runs to 31 Dec.
                    if (abierto.HasValue)
                        periodos.Add((abierto.Value, y1));
                }
                else if (e.FechaIngreso.HasValue)
                {
                    item.FuentePeriodos = "INGRESO";
                    var desde = e.FechaIngreso.Value.Date > y0 ? e.FechaIngreso.Value.Date : y0;
                    var hasta = esBaja ? e.FechaBaja!.Value.Date : y1;
                    if (hasta >= desde)
                        periodos.Add((desde, hasta));
                }

                // ── Días pagados en nómina que ningún movimiento cubre ──
                if (movs.Count > 0 && !string.IsNullOrWhiteSpace(e.Curp) && diasPagadosPorCurp.TryGetValue(e.Curp, out var pagados))
                {
                    var limite = esBaja ? e.FechaBaja!.Value.Date : y1;
                    var cubiertos = new HashSet<DateTime>();
                    foreach (var (desde, hasta) in periodos)
                        for (var d = desde; d <= hasta; d = d.AddDays(1))
                            cubiertos.Add(d);

                    var faltantes = new SortedSet<DateTime>();
                    foreach (var (desde, hasta) in pagados)
                        for (var d = desde; d <= hasta && d <= limite; d = d.AddDays(1))
                            if (!cubiertos.Contains(d))
                                faltantes.Add(d);

                    // Fewer than 7 uncovered paid days are ignored. Otherwise the covered days and
                    // the missing days are merged into one day set, and the periods are rebuilt
                    // from it.
                    if (faltantes.Count >= 7)
                    {
                        foreach (var d in faltantes)
                            cubiertos.Add(d);

                        var dias = cubiertos.OrderBy(d => d).ToList();
                        periodos = new List<(DateTime Desde, DateTime Hasta)>();
                        var inicio = dias[0];
                        var fin    = dias[0];
                        foreach (var d in dias.Skip(1))
                        {
                            // Consecutive days join one period, and any gap starts a new one. For
                            // example, days 1–10 and 12–20 give two periods.
                            if ((d - fin).TotalDays <= 1)
                            {
                                fin = d;
                            }
                            else
                            {
                                periodos.Add((inicio, fin));
                                inicio = fin = d;
                            }
                        }
                        periodos.Add((inicio, fin));

                        item.FuentePeriodos = "MOVIMIENTOS+NOMINA";
                        item.Observaciones.Add($"Se agregaron {faltantes.Count} días pagados en nómina sin movimiento ({F(faltantes.Min)} a {F(faltantes.Max)}).");
                    }
                }

                // ── El último periodo de una baja termina en la fecha de baja ──
                if (esBaja && periodos.Count > 0)
                {
                    var ultimo = periodos[periodos.Count - 1];
                    // Only trims when the last period spans the termination date. The note is
                    // added only when the overrun is more than one day.
                    if (ultimo.Hasta > e.FechaBaja!.Value.Date && ultimo.Desde <= e.FechaBaja.Value.Date)
                    {
                        if ((ultimo.Hasta - e.FechaBaja.Value.Date).TotalDays > 1)
                            item.Observaciones.Add($"El periodo terminaba el {F(ultimo.Hasta)}; se recorta a la baja del {F(e.FechaBaja.Value)}.");
                        periodos[periodos.Count - 1] = (ultimo.Desde, e.FechaBaja.Value.Date);
                    }
                }

                item.Periodos = periodos.Select(x => F(x.Desde) + " al " + F(x.Hasta)).ToList();
                // A full year from 1 Jan to 31 Dec counts 365 days, or 366 in a leap year.
                item.DiasAnio = periodos.Sum(x => Math.Max(0, DiasAnioNatural(x.Desde, x.Hasta)));

                if (periodos.Count > 1)
                    item.Observaciones.Add($"{periodos.Count} periodos trabajados en {anio} (baja y reingreso).");

                if (!esBaja && movs.Count > 0 && !periodos.Any(x => x.Hasta == y1))
                    item.Observaciones.Add("Empleado activo sin periodo abierto al cierre del año según movimientos.");

                // Applies only to hires on or after 1 Jan. A start that differs by up to one day
                // is tolerated.
                if (e.FechaIngreso >= y0 && periodos.Count > 0
                    && Math.Abs((periodos[0].Desde - e.FechaIngreso.Value.Date).TotalDays) > 1)
                    item.Observaciones.Add($"La fecha de ingreso {F(e.FechaIngreso.Value)} no coincide con el inicio del primer periodo {F(periodos[0].Desde)}.");

                // ── Aguinaldo ─────────────────────────────────────
                item.AguinaldoAnio = Redondear2(sd * 15m * item.DiasAnio / 365m);
                // Bonus payments count from 1 Jan through 31 Jan of the following year.
                var aguinaldos = percs
                    .Where(x => x.Tipo == "AGUINALDO" && x.FechaPago >= y0 && x.FechaPago <= y1.AddDays(31))
                    .ToList();
                item.AguinaldoPagado = Redondear2(aguinaldos.Sum(x => x.Importe));
                item.AguinaldoFechaPago = aguinaldos.Count > 0 ? aguinaldos.Max(x => x.FechaPago) : null;

                if (esBaja)
                {
                    // Positive means overpaid. Differences within ±1 produce no note.
                    item.AguinaldoDiferencia = Redondear2(item.AguinaldoPagado - item.AguinaldoAnio);
                    if (item.AguinaldoPagado == 0m && item.AguinaldoAnio > 0m)
                        item.Observaciones.Add("Aguinaldo proporcional no pagado en el finiquito.");
                    else if (item.AguinaldoDiferencia > 1m)
                        item.Observaciones.Add("Aguinaldo del finiquito pagado de más.");
                    else if (item.AguinaldoDiferencia < -1m)
                        item.Observaciones.Add("Aguinaldo del finiquito pagado de menos.");
                }
                else
                {
                    // Never negative, so an overpayment to an active employee shows as zero
                    // pending.
                    item.AguinaldoPorPagar = Math.Max(0m, Redondear2(item.AguinaldoAnio - item.AguinaldoPagado));
                    // The advance note appears only when every bonus payment was a special payroll
                    // dated before December.
                    if (item.AguinaldoPagado > 0m
                        && aguinaldos.All(x => x.TipoNomina == "ESPECIAL" && x.FechaPago.Month < 12))
                        item.Observaciones.Add($"Aguinaldo pagado por anticipado: {item.AguinaldoPagado.ToString("N2", Inv)} el {F(item.AguinaldoFechaPago!.Value)}.");
                    // The exempt part is capped at 30 × Uma2026. For example, 5000 pending gives
                    // 3519.30 exempt and 1480.70 taxed.
                    item.Exento  = Math.Min(item.AguinaldoPorPagar, exentoAguinaldo);
                    item.Gravado = Redondear2(item.AguinaldoPorPagar - item.Exento);
                }

                // ── Antigüedad y vacaciones ───────────────────────
                var corte = esBaja ? e.FechaBaja!.Value.Date : hoy;
                var ultimaAlta = movs.LastOrDefault(m => m.Tipo == "ALTA" && m.Fecha!.Value.Date <= corte);
                DateTime? antiguedadDesde = ultimaAlta?.Fecha?.Date ?? e.FechaIngreso?.Date;

                if (antiguedadDesde.HasValue && antiguedadDesde <= corte)
                {
                    item.AntiguedadDesde = antiguedadDesde;
                    var inicio = antiguedadDesde.Value;
                    // Subtracts one when this year's anniversary has not yet arrived. For example,
                    // start 15 Mar 2020 and cutoff 14 Mar 2025 give 4.
                    int anios = corte.Year - inicio.Year
                              - (corte < inicio.AddYears(corte.Year - inicio.Year) ? 1 : 0);
                    item.AniosCumplidos = Math.Max(0, anios);

                    var aniversario = inicio.AddYears(item.AniosCumplidos);
                    item.UltimoAniversario  = item.AniosCumplidos > 0 ? aniversario : null;
                    item.ProximoAniversario = inicio.AddYears(item.AniosCumplidos + 1);
                    item.DiasVacAnioCumplido = DiasVacaciones(item.AniosCumplidos);

                    // Taken vacation and vacation premium count only from the last anniversary, or
                    // from the start date in the first year.
                    var refDesde = item.UltimoAniversario ?? inicio;
                    var vacaciones = percs
                        .Where(x => x.Tipo != "AGUINALDO" && x.Tipo != "PRIMA VACACIONAL" && x.FechaPago >= refDesde
                                 && !(esBaja && x.TipoNomina == "ESPECIAL"
                                      && x.FechaPago >= e.FechaBaja!.Value.AddDays(-7)
                                      && x.FechaPago <= e.FechaBaja.Value.AddDays(7)))
                        .ToList();
                    // Days taken are inferred from money: paid amount / daily wage, to one
                    // decimal. For example, 3000 / 500 = 6.0 days.
                    item.DiasVacTomados = sd > 0m ? Math.Round(vacaciones.Sum(x => x.Importe) / sd, 1) : 0m;
                    item.PrimaVacPagada = Redondear2(percs
                        .Where(x => x.Tipo == "PRIMA VACACIONAL" && x.FechaPago >= refDesde)
                        .Sum(x => x.Importe));
                    item.SaldoVac = Math.Max(0m, item.DiasVacAnioCumplido - item.DiasVacTomados);

                    // Days elapsed since the last anniversary, with the start date used in year 0.
                    // The next year's entitlement accrues pro rata over 365 days.
                    int diasDesdeAniversario = DiasAnioNatural(aniversario, corte) - 1;
                    item.DiasVacProporcional = Math.Round(
                        (DiasVacaciones(item.AniosCumplidos + 1) * Math.Max(0, diasDesdeAniversario)) / 365m, 2);
                    // Saldo days × daily wage × 1.25. For example, 4 × 500 × 1.25 = 2500.00.
                    item.ValorSaldoVac = Redondear2(item.SaldoVac * sd * 1.25m);

                    // Flags active employees whose unused balance is more than six months past the
                    // last anniversary.
                    if (item.AniosCumplidos > 0 && item.SaldoVac > 0m && !esBaja
                        && hoy > item.UltimoAniversario!.Value.AddMonths(6))
                        item.Observaciones.Add($"Saldo de {item.SaldoVac:0.##} días de vacaciones del año {item.AniosCumplidos} con más de 6 meses sin disfrutar.");

                    if (esBaja)
                    {
                        item.VacFiniquitoCorresponde = Redondear2((item.SaldoVac + item.DiasVacProporcional) * sd * 1.25m);
                        // Settlement vacation payments are non-bonus special-payroll lines within
                        // seven days either side of the termination date.
                        var finiquito = percs
                            .Where(x => x.Tipo != "AGUINALDO"
                                     && x.TipoNomina == "ESPECIAL"
                                     && x.FechaPago >= e.FechaBaja!.Value.AddDays(-7)
                                     && x.FechaPago <= e.FechaBaja.Value.AddDays(7))
                            .ToList();
                        item.VacFiniquitoPagado = Redondear2(finiquito.Sum(x => x.Importe));
                        // Positive means overpaid. Differences within ±10 produce no note.
                        item.VacFiniquitoDiferencia = Redondear2(item.VacFiniquitoPagado.Value - item.VacFiniquitoCorresponde.Value);

                        if (item.VacFiniquitoPagado == 0m && item.VacFiniquitoCorresponde > 0m)
                            item.Observaciones.Add("Vacaciones del finiquito no pagadas.");
                        else if (item.VacFiniquitoDiferencia < -10m)
                            item.Observaciones.Add("Vacaciones del finiquito pagadas de menos.");
                        else if (item.VacFiniquitoDiferencia > 10m)
                            item.Observaciones.Add("Vacaciones del finiquito pagadas de más.");
                    }
                }

                // ── Coherencia de recibos ─────────────────────────
                if (esBaja && item.UltimoRecibo.HasValue
                    && (item.UltimoRecibo.Value - e.FechaBaja!.Value).TotalDays > 30)
                    item.Observaciones.Add("Último recibo del " + F(item.UltimoRecibo.Value) + " posterior a la baja.");

                if (!esBaja && !item.UltimoRecibo.HasValue)
                {
                    item.Observaciones.Add("Sin recibos de nómina registrados.");
                }
                else if (!esBaja && ultimaConstancia.HasValue
                         && (ultimaConstancia.Value - item.UltimoRecibo!.Value).TotalDays > 31)
                {
                    item.Observaciones.Add("Último recibo del " + F(item.UltimoRecibo.Value) + " anterior a la última constancia.");
                }

                resultado.Add(item);
            }

            // Results are sorted by status text and then by name.
            return (
                resultado
                    .OrderBy(x => x.Estatus)
                    .ThenBy(x => x.Nombre)
                    .ToList(),
                ultimaConstancia
            );
        }

        /// <summary>
        /// Used only to derive the 30-unit bonus exemption cap.
        /// </summary>
        public const decimal Uma2026 = 117.31m;

        /// <summary>
        /// Keeps the date and N2 formats in notes independent of the server's culture.
        /// </summary>
        private static readonly System.Globalization.CultureInfo Inv = System.Globalization.CultureInfo.InvariantCulture;
    }
}
