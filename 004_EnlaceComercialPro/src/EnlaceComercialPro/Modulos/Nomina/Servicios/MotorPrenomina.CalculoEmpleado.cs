/*
 * Computes one employee's payroll lines inside the caller's transaction. It caps the contribution
 * base and derives paid, rest-day and contribution days from the employee's date pair and absence
 * sets. It then prices salary, rest-day pay and overtime. With zero earnings it writes only zero
 * earning lines, carried deductions and a negative net. Otherwise it computes tax, worker dues,
 * the fixed fee, bimonthly housing-credit instalments and other deductions, writing each through
 * RegistrarAsync or InsertarConceptoAsync. Results also land in shared context state
 * (DiasEmpleado, ResultadosImss, EmpleadosSalarioMinimo, counters and totals) that later readers
 * depend on.
 */
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private sealed partial class ContextoCalculo
    {
        /// <summary>
        /// Every insert joins tx. sbc is the contribution base and sd the daily salary, and only sd
        /// decides whether anything is written.
        /// </summary>
        private async Task CalcularEmpleadoAsync(SqlTransaction tx, int id, decimal sbc, decimal sd)
        {
            // Caps the base at TopeUmasSbc times Uma; e.g. a cap of 25 with Uma 100 limits sbc to
            // 2500.
            if (sbc > TopeUmasSbc * Uma)
                sbc = TopeUmasSbc * Uma;

            // A non-positive daily salary only adds a warning, and only when name data exists. No
            // lines are saved and EmpleadosProcesados is not incremented.
            if (sd <= 0m)
            {
                if (DatosEmpleado.TryGetValue(id, out var datos))
                    Avisos.Add((datos.Item1, datos.Item2, MensajeSinSalario));
                return;
            }

            // Missing entries yield default tuples, so an employee absent from FechasEmpleado
            // passes default dates to DiasEnPeriodo.
            var ausentismo = AusentismoEmpleado.GetValueOrDefault(id);
            FechasEmpleado.TryGetValue(id, out var fechas);
            var (dias, diasImss) = DiasEnPeriodo(fechas.Item1, fechas.Item2, Desde, Hasta, EsDiaLaborable);

            // Counts the employee once if any absence figure is positive, however many are.
            if (ausentismo.Item1 > 0m || ausentismo.Item4 > 0m || ausentismo.Item5 > 0m || ausentismo.Item2 > 0m || ausentismo.Item3 > 0m)
                EmpleadosConIncidencias++;

            // Only dates inside the period count. Paid days are floored at zero even when absences
            // exceed the days in range.
            decimal faltas = Faltas.TryGetValue(id, out var incSet) ? incSet.Count(DentroDelPeriodo) : 0;
            decimal incapacidades = Incapacidades.TryGetValue(id, out var incapSet) ? incapSet.Count(DentroDelPeriodo) : 0;
            decimal diasPagados = Math.Max(0m, dias - faltas);
            decimal permisos = 0m;
            decimal incapacidadHoras = 0m;
            decimal descuentoHoras = 0m;

            // In hour mode, unpaid permits are counted over the employee's clipped range rather
            // than the whole period and also reduce paid days.
            if (ManejaHoras)
            {
                var (rangoInicio, rangoFin) = RangoEnPeriodo(fechas.Item1, fechas.Item2, Desde, Hasta);
                Func<DateTime, bool> enRango = x => x >= rangoInicio && x <= rangoFin;
                permisos = PermisosSinGoce.TryGetValue(id, out var setPermisos) ? setPermisos.Count(enRango) : 0m;
                incapacidadHoras = IncapacidadesPorHoras.TryGetValue(id, out var setIncap) ? setIncap.Count(enRango) : 0m;
                diasPagados = Math.Max(0m, diasPagados - permisos);
                // A missing or non-positive workday falls back to 8 hours; e.g. 4 missing hours at
                // sd 400 over 8 hours deducts 200.
                decimal jornada = JornadaHoras.GetValueOrDefault(id, 8m);
                if (jornada <= 0m)
                    jornada = 8m;
                descuentoHoras = Math.Round(HorasFaltantes.GetValueOrDefault(id) * sd / jornada, 2);
            }

            // Rest days scale with days less both disability counts; e.g. FactorSeptimo 1,
            // DivisorSeptimo 6 and 6 base days give 1.00.
            decimal diasBase = Math.Max(0m, dias - incapacidades - incapacidadHoras);
            decimal diasSeptimo = Math.Round(FactorSeptimo * diasBase / DivisorSeptimo, 2);
            decimal diasCotizados = diasImss;
            decimal diasIncapacidadImss = ManejaHoras ? incapacidadHoras : 0m;
            // Stores paid days, paid plus rest days, contribution days, hour-based disability,
            // ausentismo.Item5 and rest days for use outside this method.
            DiasEmpleado[id] = (diasPagados, Math.Round(diasPagados + diasSeptimo, 2), diasCotizados, diasIncapacidadImss, ausentismo.Item5, diasSeptimo);

            // The hour discount is taken after rounding, and the result is floored at zero.
            decimal sueldo = Math.Max(0m, Math.Round(sd * diasPagados, 2) - descuentoHoras);
            decimal pagoSeptimo = Math.Round(sd * diasSeptimo, 2);

            // Without overtime incidents the default result gives zero Total and Gravado. A
            // per-employee minimum wage overrides SalarioMinimo.
            ResultadoHorasExtra horasExtra = HorasExtra.TryGetValue(id, out var incidenciasHe)
                ? CalculadorHorasExtra.Calcular(incidenciasHe, sd, JornadaHoras.GetValueOrDefault(id, 8m), SalarioMinimoPorEmpleado.TryGetValue(id, out var smHe) ? smHe : SalarioMinimo, Uma, 1m)
                : default;
            decimal totalHorasExtra = horasExtra.Total;
            var adicionales = PercepcionesAdicionales.GetValueOrDefault(id);
            decimal totalPercepciones = sueldo + pagoSeptimo + totalHorasExtra + adicionales.Item1;

            // No tax or dues are computed here. Net is the negative sum of prior, no-salary and
            // other deductions; e.g. 100, 50 and 0 give -150. TotalSueldos and TotalNeto are left
            // unchanged.
            if (totalPercepciones <= 0m)
            {
                decimal deduccionesPrevias = DeduccionesPrevias.GetValueOrDefault(id);
                var deduccionesSinSueldo = DeduccionesSinSueldo.GetValueOrDefault(id) ?? new List<(int, decimal)>();
                decimal totalSinSueldo = deduccionesSinSueldo.Sum(x => x.Item2);
                decimal otrosDescuentosSinSueldo = OtrosDescuentos.GetValueOrDefault(id);

                await RegistrarAsync(tx, id, TipoPercepcion, 1, 0m, 0m);
                await RegistrarAsync(tx, id, TipoPercepcion, 3, 0m, 0m);
                foreach (var (concepto, importe) in deduccionesSinSueldo)
                    await InsertarConceptoAsync(Conexion, tx, NominaId, id, concepto, importe, 0m);
                if (otrosDescuentosSinSueldo != 0m)
                    await RegistrarAsync(tx, id, TipoDeduccion, ConceptoOtrosDescuentos, otrosDescuentosSinSueldo, 0m);
                await RegistrarAsync(tx, id, TipoNeto, 0, Math.Round(0m - deduccionesPrevias - totalSinSueldo - otrosDescuentosSinSueldo, 2), 0m);
                EmpleadosProcesados++;
                return;
            }

            // The taxable base uses only the taxable parts of overtime and additional earnings,
            // while total earnings use the full amounts.
            decimal baseIsr = sueldo + pagoSeptimo + horasExtra.Gravado + adicionales.Item2;
            ResultadoIsr isr = CalculadorIsr.CalcularPeriodo(baseIsr, 7m, true);
            ImssResult imss = CalculadorImss.Calcular(sbc, diasCotizados, diasIncapacidadImss, ausentismo.Item5, Uma, DatosImssEmpleado(id), ParametrosImss);
            ResultadosImss[id] = (imss, baseIsr);

            // Listed discounts feed the total here and are also written one by one further down.
            decimal deducciones = DescuentosEmpleado.GetValueOrDefault(id)?.Sum(x => x.Item2) ?? 0m;
            decimal salarioMinimo = SalarioMinimoPorEmpleado.TryGetValue(id, out var sm) ? sm : SalarioMinimo;
            // The half-cent tolerance absorbs rounding. Such employees are recorded, and their
            // worker dues are zeroed below.
            bool esSalarioMinimo = sd <= salarioMinimo + 0.005m;
            if (esSalarioMinimo)
                EmpleadosSalarioMinimo.Add(id);

            // Applies only when the fee is positive and the employee is enrolled and not exempt.
            decimal cuotaFija = CuotaFija > 0m && EmpleadosCuotaFija.Contains(id) && !EmpleadosExentosCuotaFija.Contains(id) ? CuotaFija : 0m;
            deducciones += cuotaFija;

            decimal infonavit = 0m;
            // Computed only with a credit factor and a concept-16 id, and only if no listed
            // discount already uses that concept, so the charge is not taken twice.
            if (CreditoInfonavit.TryGetValue(id, out var factorInfonavit) && IdsConcepto.TryGetValue((TipoDeduccion, 16), out var idInfonavit))
            {
                var descuentos = DescuentosEmpleado.GetValueOrDefault(id) ?? new List<(int, decimal)>();
                if (!descuentos.Any(x => x.Item1 == idInfonavit))
                {
                    var (inicio, fin) = RangoEnPeriodo(fechas.Item1, fechas.Item2, Desde, Hasta);
                    Faltas.TryGetValue(id, out var faltasInfonavit);
                    var bimestres = new List<(decimal Dias, decimal DiasBimestre)>();
                    decimal faltasDescontables = 0m;

                    // Walks bimesters from InicioBimestre(inicio), clipping each to the employee's
                    // range. In modes other than 0, absence dates are tallied instead of counted
                    // as days. Each entry keeps the full bimester length as its second value.
                    for (DateTime bimestre = InicioBimestre(inicio); bimestre <= fin; bimestre = bimestre.AddMonths(2))
                    {
                        DateTime desdeBimestre = inicio > bimestre ? inicio : bimestre;
                        DateTime hastaBimestre = fin < bimestre.AddMonths(2).AddDays(-1) ? fin : bimestre.AddMonths(2).AddDays(-1);
                        decimal diasBimestre = 0m;
                        for (DateTime dia = desdeBimestre; dia <= hastaBimestre; dia = dia.AddDays(1))
                        {
                            if (ModoAusentismoInfonavit != 0 && faltasInfonavit != null && faltasInfonavit.Contains(dia))
                                faltasDescontables++;
                            else
                                diasBimestre++;
                        }
                        bimestres.Add((diasBimestre, (decimal)(bimestre.AddMonths(2) - bimestre).TotalDays));
                    }

                    // Mode 0 ignores absences. Otherwise it takes Item5 less absences already
                    // skipped in the loop, plus Item1 only in mode 1.
                    decimal ausencias = ModoAusentismoInfonavit == 0
                        ? 0m
                        : Math.Max(0m, ausentismo.Item5 - faltasDescontables) + (ModoAusentismoInfonavit == 1 ? ausentismo.Item1 : 0m);
                    // Remaining absences come off the latest bimester first; e.g. 5 absences over
                    // bimesters with 3 and 10 days leave 3 and 5.
                    for (int idx = bimestres.Count - 1; idx >= 0 && ausencias > 0m; idx--)
                    {
                        decimal aplicar = Math.Min(ausencias, bimestres[idx].Dias);
                        bimestres[idx] = (bimestres[idx].Dias - aplicar, bimestres[idx].DiasBimestre);
                        ausencias -= aplicar;
                    }

                    foreach (var (diasBim, diasTotales) in bimestres)
                    {
                        // Only bimesters with days left add the amortization CalculadorInfonavit
                        // returns for those days and that bimester length.
                        if (diasBim > 0m)
                            infonavit += CalculadorInfonavit.Calcular(ModoInfonavit.FactorDescuento, factorInfonavit, sbc, diasBim, diasTotales, 0m, esSalarioMinimo).Amortizacion;
                    }
                    deducciones += infonavit;
                }
            }

            decimal otrosDescuentos = OtrosDescuentos.GetValueOrDefault(id);
            // Retained tax is Isr plus Subsidio as returned. It drops to zero when
            // AplicaIsrSalarioMinimo is off and the rounded taxable base is at most 7 times the
            // applicable minimum wage.
            decimal isrRetenido = isr.Isr + isr.Subsidio;
            if (!AplicaIsrSalarioMinimo && salarioMinimo > 0m && Math.Round(baseIsr, 2) <= Math.Round(salarioMinimo * 7m, 2))
                isrRetenido = 0m;

            // Minimum-wage employees pay no worker dues, although ResultadosImss keeps the full
            // result.
            decimal invalidezVida = esSalarioMinimo ? 0m : imss.D5_InvVidaObr;
            decimal cesantia = esSalarioMinimo ? 0m : imss.D6_CesantiaObr;
            decimal enfermedadMaternidad = esSalarioMinimo ? 0m : imss.D11_EnfMatObr;
            decimal totalImss = esSalarioMinimo ? 0m : imss.D52_TotalObr;

            decimal totalDeducciones = isrRetenido + invalidezVida + cesantia + enfermedadMaternidad + DeduccionesPrevias.GetValueOrDefault(id) + deducciones + otrosDescuentos;
            // When deductions exceed earnings, the adjustment equals the shortfall so net lands at
            // zero; e.g. 1000 earnings against 1200 deductions give 200 and net 0.
            decimal ajusteNeto = totalPercepciones - totalDeducciones < 0m ? Math.Round(totalDeducciones - totalPercepciones, 2) : 0m;
            decimal neto = Math.Round(totalPercepciones - totalDeducciones + ajusteNeto, 2);

            // Earning lines record the same amount as both value and taxable value.
            await RegistrarAsync(tx, id, TipoPercepcion, 1, sueldo, sueldo);
            await RegistrarAsync(tx, id, TipoPercepcion, 3, pagoSeptimo, pagoSeptimo);
            if (totalHorasExtra > 0m && IdsConcepto.TryGetValue((TipoPercepcion, 4), out var idHorasExtra))
                await InsertarHorasExtraAsync(Conexion, tx, NominaId, id, idHorasExtra, horasExtra);

            // The tax line is always written, even at zero. Subsidy and retained-tax lines are
            // written only when nonzero.
            await RegistrarAsync(tx, id, TipoDeduccion, ConceptoIsr, isr.Isr, 0m);
            if (isr.Subsidio != 0m)
                await RegistrarAsync(tx, id, TipoDeduccion, ConceptoSubsidio, isr.Subsidio, 0m);
            if (isrRetenido != 0m)
                await RegistrarAsync(tx, id, TipoDeduccion, ConceptoIsrRetenido, isrRetenido, 0m);

            await RegistrarAsync(tx, id, TipoDeduccion, 5, invalidezVida, 0m);
            await RegistrarAsync(tx, id, TipoDeduccion, 6, cesantia, 0m);
            await RegistrarAsync(tx, id, TipoDeduccion, 11, enfermedadMaternidad, 0m);
            await RegistrarAsync(tx, id, TipoDeduccion, ConceptoTotalImss, totalImss, 0m);

            // Every listed discount is written, including any concept-16 entry, which is why the
            // computed credit was skipped above.
            foreach (var (concepto, importe) in DescuentosEmpleado.GetValueOrDefault(id) ?? new List<(int, decimal)>())
                await InsertarConceptoAsync(Conexion, tx, NominaId, id, concepto, importe, 0m);

            if (infonavit != 0m)
                await RegistrarAsync(tx, id, TipoDeduccion, 16, infonavit, 0m);
            if (cuotaFija != 0m)
                await RegistrarAsync(tx, id, TipoDeduccion, 14, cuotaFija, 0m);

            // The total credit line adds listed concept-16 discounts to the computed instalments.
            if (IdsConcepto.TryGetValue((TipoDeduccion, 16), out var idInfonavitTotal))
            {
                decimal totalInfonavit = (DescuentosEmpleado.GetValueOrDefault(id) ?? new List<(int, decimal)>())
                    .Where(x => x.Item1 == idInfonavitTotal)
                    .Sum(x => x.Item2) + infonavit;
                if (totalInfonavit != 0m)
                    await RegistrarAsync(tx, id, TipoDeduccion, ConceptoTotalInfonavit, totalInfonavit, 0m);
            }

            if (otrosDescuentos != 0m)
                await RegistrarAsync(tx, id, TipoDeduccion, ConceptoOtrosDescuentos, otrosDescuentos, 0m);
            // The adjustment is stored negated, offsetting the excess deductions.
            if (ajusteNeto != 0m)
                await RegistrarAsync(tx, id, TipoDeduccion, ConceptoAjusteNeto, -ajusteNeto, 0m);

            // Net is always written, and the run totals accumulate only on this path.
            await RegistrarAsync(tx, id, TipoNeto, 0, neto, 0m);
            EmpleadosProcesados++;
            TotalSueldos += sueldo;
            TotalNeto += neto;
        }
    }
}
