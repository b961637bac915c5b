/*
 * The bodies MotorPrenomina.cs declares and no piece supplies, written from their callers
 * (ImportFitController: CalcularAsync returns employees, employees with incidents, earnings and
 * net, plus the pending list). A period is loaded through MotorPrenominaDatos, the concept
 * catalogue through PrenominaDatos, the fixed-fee Infonavit credits through MotorPrenominaDatos and
 * the fiscal tables through 003's EcpFiscalLoader; each employee's receipt is computed by 003's
 * MotorNomina (ISR by IsrCalculator, IMSS, Infonavit) and written to nomina.CalcDet in one
 * transaction. The statement that reads the period's employees and the one that keeps their
 * salaries are not in the source (MotorPrenominaSql).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.Data.SqlClient;
using QuareNo.Motor;
using QuareNo.Motor.Datos;
using QuareNo.Motor.Fiscal;
using QuareNo.Motor.Modelo;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    /// <summary>
    /// Opens the connection only when it is not already open and runs _provisioner.EnsureAsync
    /// before any read. The result holds the calculated employees, the employees with incidents,
    /// total earnings, net pay and the pending list.
    /// </summary>
    public partial async Task<(int, int, decimal, decimal, List<(string, string, string)>)> CalcularAsync(SqlConnection db, int idPeriodo, bool aplicarAusencias)
    {
        if (db.State != System.Data.ConnectionState.Open) await db.OpenAsync();
        await _provisioner.EnsureAsync(db);
        // An affected period keeps its accumulated totals: it must be un-posted before it is computed again.
        if (await PeriodoNomina.EstaAfectadoAsync(db, idPeriodo))
            throw new PeriodoNomina.PeriodoBloqueadoException(PeriodoNomina.MsgBloqueado);
        var calculo = new CalculoPeriodo(this, db, idPeriodo, aplicarAusencias);
        if (!await calculo.CargarAsync())
        {
            // A missing period record adds a warning and returns zeros with the calculation's
            // pending list, and no transaction is started.
            AgregarAviso("Periodo " + idPeriodo, "no existe");
            return (0, 0, 0m, 0m, calculo.Pendientes);
        }
        return await calculo.EjecutarAsync();
    }

    /// <summary>Renglones de CalcDet reunidos durante la corrida, escritos por PersistirCalcDetAsync.</summary>
    private readonly List<(int IdEmpleado, int IdConcepto, decimal Importe, decimal Gravado)> _filasCalcDet = new();

    /// <summary>
    /// Escribe los renglones reunidos y avisa de los empleados cuyo sueldo del periodo no llega al
    /// salario mínimo de los días pagados.
    /// </summary>
    private partial async Task PersistirCalcDetAsync(SqlConnection db, SqlTransaction tx, int idPeriodo, decimal uma, decimal dias, Dictionary<int, (decimal, decimal)> baseE, Dictionary<int, decimal>? smgEmp, decimal smgDefault)
    {
        // Each collected row is inserted inside the caller's transaction. The list is then cleared
        // so a later run on the same engine does not insert those rows again.
        foreach (var (idEmpleado, idConcepto, importe, gravado) in _filasCalcDet)
            await InsertarDetAsync(db, tx, idPeriodo, idEmpleado, idConcepto, importe, gravado);
        _filasCalcDet.Clear();
        // The second value in baseE is the employee's wage for days paid, without sevenths. It is
        // compared with the minimum wage times the period-level paid days. For example, smg 200
        // and 15 days give 3000.00, and a wage of 2999.99 plus 0.005 is below that, so a warning
        // is added. A zero wage is never reported.
        foreach (var (idEmpleado, (_, sueldo)) in baseE)
        {
            // The employee's own minimum wage is used when the map exists and holds the id;
            // otherwise smgDefault is used.
            decimal smg = smgEmp != null && smgEmp.TryGetValue(idEmpleado, out var s) ? s : smgDefault;
            if (sueldo > 0m && sueldo + 0.005m < Math.Round(smg * dias, 2))
                AgregarAviso("Sueldo bajo el mínimo", $"empleado {idEmpleado}: {sueldo:N2}");
        }
    }

    /// <summary>
    /// Recibo de un empleado por 003: sueldo de los días pagados y séptimos, IMSS obrero y patronal,
    /// ISR/subsidio de la base gravable del periodo e Infonavit si el empleado tiene crédito de
    /// cuota fija.
    /// </summary>
    internal static Recibo CalcularRecibo(IsrCalculator isr, TasasImss tasas, DateTime fin, decimal uma, decimal primaRiesgo,
        decimal sd, decimal sbc, decimal diasPagados, int septimos, decimal diasCotizados, decimal faltas, decimal incapacidades,
        decimal percepcionesGravadas, decimal cuotaInfonavit)
    {
        // Each wage part is rounded on its own before the taxed extras are added. For example, sd
        // 250, 5 paid days, 2 sevenths and 100 taxed give 1250 + 500 + 100 = 1850.
        decimal gravable = Math.Round(sd * diasPagados, 2) + Math.Round(sd * septimos, 2) + percepcionesGravadas;
        // The monthly subsidy adjustment applies on the period that closes the month.
        var isrPeriodo = isr.CalcularPeriodo(gravable, diasCotizados, fin.AddDays(1).Day == 1);
        // The state payroll rate is fixed at 0. An Infonavit credit is built only for a positive
        // fixed fee, and ISR and subsidy come from the period calculation above rather than from
        // the receipt engine.
        return new MotorNomina().CalcularRecibo(new QuareNo.Motor.Modelo.ContextoCalculo
        {
            SueldoDiario = sd,
            DiasPago = diasPagados,
            Septimos = septimos,
            Sbc = sbc,
            DiasCotizadas = diasCotizados,
            DiasAusencia = faltas,
            DiasIncapacidad = incapacidades,
            Uma = uma,
            PrimaRiesgo = primaRiesgo,
            TasasImss = tasas,
            TasaIsn = 0m,
            Infonavit = cuotaInfonavit > 0m ? new CreditoInfonavit(ModoInfonavit.CuotaFija, cuotaInfonavit, diasCotizados) : null,
            FechaPeriodo = DateOnly.FromDateTime(fin),
            Isr = isrPeriodo.Isr,
            Subsidio = isrPeriodo.Subsidio,
        });
    }

    private sealed partial class CalculoPeriodo
    {
        /// <summary>
        /// Loaded in CargarCatalogosAsync and passed to every receipt.
        /// </summary>
        private decimal _primaRiesgo;
        /// <summary>
        /// Fixed Infonavit fee per employee id. Employees without an entry read 0 through
        /// GetValueOrDefault, so they get no credit.
        /// </summary>
        private readonly Dictionary<int, decimal> _cuotaInfonavit = new();

        /// <summary>
        /// The order matters. Catalogues load first because CargarEmpleadosAsync uses _topeSbc, and
        /// incidents load before PrecalcularAsync counts them.
        /// </summary>
        internal partial async Task<bool> CargarAsync()
        {
            dynamic? periodo = await MotorPrenominaDatos.PeriodoAsync(_db, _idPeriodo);
            if (periodo == null) return false;
            _fechaIni = ((DateTime)periodo.WC_DESDE).Date;
            _fechaFin = ((DateTime)periodo.WC_HASTA).Date;
            // A null type becomes 0.
            _idTipoPeriodo = Convert.ToInt32(periodo.WC_ID_T_PERIODO ?? 0);
            _ejercicio = _fechaFin.Year;
            _mes = _fechaFin.Month;
            // Both ends are inclusive, so a period from the 1st to the 15th gives 15 days.
            _diasPeriodo = (decimal)(_fechaFin - _fechaIni).TotalDays + 1;
            // Paid days fall back from WC_DIAS_PAGADOS to PP_DIAS and then to the calendar length.
            _diasPago = Convert.ToInt32(periodo.WC_DIAS_PAGADOS ?? periodo.PP_DIAS ?? _diasPeriodo);
            // Rest days are the weekend positions of the period's first week.
            for (int i = 0; i < 7; i++)
                if (_fechaIni.AddDays(i).DayOfWeek is DayOfWeek.Saturday or DayOfWeek.Sunday)
                    _diasDescanso.Add(i + 1);
            await CargarCatalogosAsync();
            await CargarEmpleadosAsync();
            await CargarIncidenciasAsync();
            await PrecalcularAsync();
            return true;
        }

        internal partial async Task CargarCatalogosAsync()
        {
            // Types are trimmed and upper-cased, with null read as "". TryAdd keeps the first id
            // when a type and number pair repeats.
            foreach (var (id, tipo, numero) in await PrenominaDatos.ConceptosIdTipoNumeroAsync(_db))
                _conceptos.TryAdd(((tipo ?? "").Trim().ToUpperInvariant(), numero), id);
            // A concept missing from the catalogue gets id 0.
            _idConceptoIsr = _conceptos.GetValueOrDefault(("D", (int)ConceptoCfdi.ISR));
            _idConceptoImss = _conceptos.GetValueOrDefault(("D", (int)ConceptoCfdi.CuotasIMSS));
            _idConceptoInfonavit = _conceptos.GetValueOrDefault(("D", (int)ConceptoCfdi.InfonavitFactor));

            // Every fiscal value is read as of the period end date.
            var loader = new EcpFiscalLoader(_db.ConnectionString);
            _isr = loader.CrearIsrCalculator(_fechaFin);
            _uma = loader.CargarParametro("UMA", _fechaFin, "GENERAL");
            _smgDefault = loader.CargarParametro("SALARIO_MINIMO", _fechaFin, "GENERAL");
            // LSS art. 28: the contribution base is capped at 25 UMA.
            _topeSbc = 25m * _uma;
            _tasas = TasasImss.LssReforma(DateOnly.FromDateTime(_fechaFin));
            _imss = new ImssCalculator();
            _infonavit = new InfonavitCalculator();
            foreach (var (idEmpleado, cuota) in await MotorPrenominaDatos.CreditosCuotaFijaAsync(_db, _fechaFin))
                _cuotaInfonavit[idEmpleado] = (decimal)cuota;
            // The integration factor is computed for one year of service.
            var (aguinaldo, vacaciones, prima) = NominaSbc.DiasPrestacionesPorAntiguedad(1);
            _factorIntegracion = NominaSbc.FactorIntegracion(aguinaldo, vacaciones, prima);
            // IMSS minimum risk premium (RIMSS art. 72) when the company has none.
            _primaRiesgo = await MotorPrenominaDatos.PrimaRiesgoFijaAsync(_db) ?? 0.005m;
        }

        internal partial async Task CargarEmpleadosAsync()
        {
            foreach (var r in await _db.QueryAsync(MotorPrenominaSql.EmpleadosPeriodo, new { p = _idPeriodo, ini = _fechaIni, fin = _fechaFin }))
            {
                int id = (int)r.IdEmpleado;
                decimal sd = Convert.ToDecimal(r.SalarioDiario ?? 0m);
                decimal sbc = Convert.ToDecimal(r.Sbc ?? 0m);
                DateTime? alta = r.FechaAlta, baja = r.FechaBaja;
                // Without a stored SBC the daily wage is integrated with the legal minimum benefits
                // for the years of service.
                if (sbc <= 0m && sd > 0m)
                {
                    // Service years are counted in whole 365-day blocks, so 800 days give 2. A
                    // hire date after the period end gives 0.
                    int anios = alta.HasValue ? Math.Max(0, (_fechaFin - alta.Value).Days / 365) : 0;
                    var (ag, vac, pr) = NominaSbc.DiasPrestacionesPorAntiguedad(anios);
                    sbc = NominaSbc.Sbc(sd, ag, vac, pr);
                }
                // Both a stored SBC and an integrated SBC are capped at _topeSbc.
                _salarios[id] = (sd, Math.Min(sbc, _topeSbc));
                _sdPorEmpleado[id] = sd;
                _altaBaja[id] = (alta, baja);
                // The third item is left empty.
                _datosEmpleado[id] = (((string?)r.Clave ?? "").Trim(), ((string?)r.Nombre ?? "").Trim(), "");
            }
        }

        internal partial async Task CargarIncidenciasAsync()
        {
            foreach (var r in await MotorPrenominaDatos.IncidenciasPeriodoAsync(_db, _idPeriodo))
            {
                // Rows without a date, or dated outside the period, are skipped.
                if (r.NF_FECHA1 == null) continue;
                DateTime fecha = ((DateTime)r.NF_FECHA1).Date;
                if (fecha < _fechaIni || fecha > _fechaFin) continue;
                AgregarFecha(_faltas, (int)r.NF_IDEMPLEADO, fecha);
            }
            foreach (var r in await MotorPrenominaDatos.HorasTurnoAsync(_db, _idPeriodo))
            {
                // Null hours read as 0, and rows with zero or negative hours are skipped.
                decimal horas = Convert.ToDecimal(r.NF_NUMEROHORAS ?? 0m);
                if (horas <= 0m) continue;
                int id = (int)r.NF_IDEMPLEADO;
                if (!_horasExtra.TryGetValue(id, out var lista)) _horasExtra[id] = lista = new List<IncidenciaHoraExtra>();
                // Every overtime entry is dated at the period start with code "HE", and its hours
                // go through HorasExtraCalculator.DecimalAHmm.
                lista.Add(new IncidenciaHoraExtra(_fechaIni, "HE", HorasExtraCalculator.DecimalAHmm(horas)));
            }
        }

        /// <summary>
        /// Runs synchronously and returns a completed task.
        /// </summary>
        internal partial Task PrecalcularAsync()
        {
            foreach (var (id, fechas) in _faltas)
            {
                // Absences are counted only on working days inside the employee's range.
                var (ini, fin) = RangoEfectivo(_altaBaja.GetValueOrDefault(id).Item1, _altaBaja.GetValueOrDefault(id).Item2, _fechaIni, _fechaFin);
                // Only employees with at least one absence get an entry; the rest read 0 later. An
                // employee with no hire or leave data is passed a pair of nulls.
                _diasFalta[id] = fechas.Count(d => d >= ini && d <= fin && !EsDescanso(d));
            }
            return Task.CompletedTask;
        }

        internal partial async Task<(int, int, decimal, decimal, List<(string, string, string)>)> EjecutarAsync()
        {
            // Deleting previous results, saving salaries, writing rows and marking the period
            // share this transaction. An exception disposes it uncommitted.
            using var tx = (SqlTransaction)await _db.BeginTransactionAsync();
            await _motor.BorrarCalcAsync(_db, tx, _idPeriodo, _mes, _ejercicio);
            var baseE = new Dictionary<int, (decimal, decimal)>();
            int conIncidencias = 0;
            // Period-level paid days, used only for the minimum-wage check.
            decimal diasPagadosPeriodo = _diasPago;
            decimal neto = 0m;
            foreach (var (id, (sd, sbc)) in _salarios)
            {
                var datos = _datosEmpleado.GetValueOrDefault(id);
                // An employee without a daily wage is listed as pending and skipped.
                if (sd <= 0m)
                {
                    Pendientes.Add((datos.Item1, datos.Item2, "Sin salario diario"));
                    continue;
                }
                var (alta, baja) = _altaBaja.GetValueOrDefault(id);
                var (laborables, naturales) = ContarDias(alta, baja, _fechaIni, _fechaFin, EsDescanso);
                if (naturales <= 0m)
                {
                    Pendientes.Add((datos.Item1, datos.Item2, "Fuera del periodo"));
                    continue;
                }
                // When aplicarAusencias is false, absences are ignored, and an employee counts as
                // having incidents only through overtime.
                decimal faltas = _aplicarAusencias ? _diasFalta.GetValueOrDefault(id) : 0m;
                if (faltas > 0m || _horasExtra.ContainsKey(id)) conIncidencias++;
                // For example, 10 working days and 2 absences give 8 paid days. The result never
                // goes below zero.
                decimal diasPagados = Math.Max(0m, laborables - faltas);
                // Sevenths are natural days minus working days, so 15 natural and 11 working days
                // give 4.
                int septimos = (int)(naturales - laborables);
                decimal smg = SmgEmpleado(id);

                // Overtime is computed only for employees with overtime rows; otherwise the
                // default gives a zero Total and Gravado. The week count is natural days over
                // DiasSemana, with a minimum of 1.
                var he = _horasExtra.TryGetValue(id, out var inc)
                    ? HorasExtraCalculator.Calcular(inc, sd, HorasJornada, smg, _uma, Math.Max(1m, naturales / DiasSemana))
                    : default;
                // Contributed days are the natural days, and incapacity days are passed as 0.
                var recibo = CalcularRecibo(_isr, _tasas, _fechaFin, _uma, _primaRiesgo, sd, sbc, diasPagados, septimos,
                    naturales, faltas, 0m, he.Gravado, _cuotaInfonavit.GetValueOrDefault(id));
                // Overtime is added as earnings concept 4 after the receipt is computed, so it is
                // not part of the receipt's own totals.
                if (he.Total > 0m)
                    recibo.Conceptos.Add(new ConceptoCalculado("P", 4, "Horas extra", he.Total, true));

                decimal percepciones = 0m, deducciones = 0m;
                // Only types P, D and T are processed, and zero amounts are skipped. T amounts are
                // written but are neither earnings nor deductions, and a deduction counts only
                // when AfectaNeto is set.
                foreach (var c in recibo.Conceptos.Where(c => c.Tipo is "P" or "D" or "T"))
                {
                    if (c.Importe == 0m) continue;
                    if (c.Tipo == "P") percepciones += c.Importe;
                    else if (c.Tipo == "D" && c.AfectaNeto) deducciones += c.Importe;
                    // A concept with no catalogue id still counts in the totals above. Its count
                    // and sum are gathered per type and number and reported after the commit.
                    if (!_conceptos.TryGetValue((c.Tipo, c.Numero), out int idConcepto))
                    {
                        var previo = _conceptosSinMapeo.GetValueOrDefault((c.Tipo, c.Numero));
                        _conceptosSinMapeo[(c.Tipo, c.Numero)] = (previo.Item1 + 1, previo.Item2 + c.Importe);
                        continue;
                    }
                    // The overtime row takes its taxed part from he.Gravado, other earnings are
                    // fully taxed, and all other types get 0.
                    decimal gravado = c.Tipo == "P" ? (c.Numero == 4 ? he.Gravado : c.Importe) : 0m;
                    _motor._filasCalcDet.Add((id, idConcepto, c.Importe, gravado));
                    _conceptosEscritos++;
                }
                await GuardarSalariosAsync(tx, id, sd, sbc);
                // The second value in baseE is the paid-day wage, without sevenths, which the
                // minimum-wage check reads.
                baseE[id] = (percepciones, Math.Round(sd * diasPagados, 2));
                _totalPercepciones += percepciones;
                _totalDeducciones += deducciones;
                neto += percepciones - deducciones;
                _empleadosCalculados++;
            }
            // Rows gathered for all employees are written together after the loop.
            await _motor.PersistirCalcDetAsync(_db, tx, _idPeriodo, _uma, diasPagadosPeriodo, baseE, _smgPorEmpleado, _smgDefault);
            await MotorPrenominaDatos.MarcarCalculadoAsync(_db, tx, _idPeriodo);
            tx.Commit();
            // Warnings are added only after a successful commit.
            foreach (var kv in _conceptosSinMapeo)
                _motor.AgregarAviso("Concepto sin mapeo", FormatearSinMapeo(kv));
            return (_empleadosCalculados, conIncidencias, _totalPercepciones, neto, Pendientes);
        }

        /// <summary>
        /// Stores the daily wage and the capped SBC inside the run's transaction.
        /// </summary>
        private partial async Task GuardarSalariosAsync(SqlTransaction tx, int id, decimal sd, decimal sbc)
            => await _db.ExecuteAsync(MotorPrenominaSql.GuardarSalarios, new { p = _idPeriodo, e = id, sd, sbc }, tx);
    }
}
