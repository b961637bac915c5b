/*
 * Declares two immutable records that carry the result of a severance settlement calculation.
 * FiniquitoResultado holds the totals, the tax split and the flags, plus two lists of
 * FiniquitoConcepto lines, one for earnings and one for deductions. Neither record computes or
 * checks anything, so each value is stored exactly as the caller supplies it. Record equality
 * compares the two lists by reference, not by their contents, and those lists can still be changed
 * after the result is built.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Resultado del cálculo de finiquito / liquidación.
/// </summary>
/// <param name="AntiguedadAnios">Antigüedad en años decimales</param>
/// <param name="AntiguedadDias">Antigüedad en días enteros</param>
/// <param name="AniosCompletos">Años completos de servicio</param>
/// <param name="Conceptos">Lista detallada de percepciones con desglose monetario</param>
/// <param name="Deducciones">Lista detallada de deducciones</param>
/// <param name="TotalPercepciones">Total bruto de todas las percepciones</param>
/// <param name="TotalExento">Porción exenta</param>
/// <param name="TotalGravable">Porción gravable</param>
/// <param name="Isr">ISR total calculado</param>
/// <param name="Imss">IMSS sobre finiquito</param>
/// <param name="TotalDeducciones">Total de deducciones</param>
/// <param name="Neto">Importe neto</param>
/// <param name="TasaEfectivaIsr">Tasa efectiva de ISR</param>
/// <param name="IsrOrdinario">Parte del ISR generado por la tarifa ordinaria</param>
/// <param name="IsrSeparacion">Parte del ISR generado por la tarifa de separación</param>
/// <param name="GravableSeparacion">Monto gravable sujeto a tarifa de separación</param>
/// <param name="GravableOrdinario">Monto gravable sujeto a tarifa ordinaria</param>
/// <param name="PrimaAntiguedadPagada">Indica si se pagó la prima de antigüedad</param>
/// <param name="PrimaAntiguedadLegalNoAplica">Indica si la prima de antigüedad legalmente no aplica</param>
public sealed record FiniquitoResultado(
    decimal AntiguedadAnios,
    int AntiguedadDias,
    int AniosCompletos,
    List<FiniquitoConcepto> Conceptos,
    List<FiniquitoConcepto> Deducciones,
    decimal TotalPercepciones,
    decimal TotalExento,
    decimal TotalGravable,
    decimal Isr,
    decimal Imss,
    decimal TotalDeducciones,
    decimal Neto,
    decimal TasaEfectivaIsr,
    decimal IsrOrdinario,
    decimal IsrSeparacion,
    decimal GravableSeparacion,
    decimal GravableOrdinario,
    bool PrimaAntiguedadPagada,
    bool PrimaAntiguedadLegalNoAplica
);

/// <summary>
/// One earnings or deduction line with its amount split into exempt and taxable parts. Value
/// equality covers all six fields, so two identical lines compare equal.
/// </summary>
public sealed record FiniquitoConcepto(
    string Clave,
    string Nombre,
    char Tipo,
    decimal Total,
    decimal Exento,
    decimal Gravable
);

// Finiquito fiscal: percepciones (sueldo, séptimo, aguinaldo, vacaciones, prima
// vacacional, despensa, otras, indemnización, separación única y prima de antigüedad)
// con su parte exenta, ISR y deducciones (IMSS, Infonavit, Fonacot, pensión y otros).
//
// Aguinaldo: días devengados en el año × días de aguinaldo / 365, menos los días ya
// pagados; exento hasta 30 UMA. Prima vacacional: 25 % de las vacaciones pendientes;
// exento hasta 15 UMA. Prima de antigüedad: 12 días por año con el salario topado a
// 2 salarios mínimos. Indemnizaciones exentas hasta 90 UMA por año de servicio.
//
// ISR: la base ordinaria se lleva a periodo mensual con la tabla; el aguinaldo y la
// prima vacacional gravables usan la tasa marginal del sueldo mensual y las
// indemnizaciones gravables la tasa efectiva del sueldo mensual.
public sealed class FiniquitoCalculator
{
    /// <summary>
    /// Days per month for the ISR table. Taxable bases are scaled to a 30.4-day month before the
    /// monthly table is applied, and the despensa exemption is turned into a monthly cap with the
    /// same factor.
    /// </summary>
    private const decimal DiasMesIsr = 30.4m;

    /// <summary>
    /// Monthly ISR table. Its Calcular gives the tax for a monthly amount and its TasaMarginal
    /// gives the marginal rate; Calcular below uses both.
    /// </summary>
    private readonly TablaIsr _isrMensual;
    /// <summary>
    /// Daily UMA. Every exemption cap is a multiple of it (30 for aguinaldo, 15 for prima
    /// vacacional, 0.4 per day for despensa, 90 per year of service for indemnizaciones), and it is
    /// passed to the IMSS calculation.
    /// </summary>
    private readonly decimal _umaDiaria;
    /// <summary>
    /// Daily minimum wage. It is used only to cap the daily salary for prima de antigüedad at twice
    /// its value.
    /// </summary>
    private readonly decimal _smgDiario;

    /// <summary>
    /// Values are stored without checks, so a zero UMA leaves every exemption at zero.
    /// </summary>
    public FiniquitoCalculator(TablaIsr isrMensual, decimal umaDiaria, decimal smgDiario)
    {
        _isrMensual = isrMensual;
        _umaDiaria = umaDiaria;
        _smgDiario = smgDiario;
    }

    // Todo monto que entra al cálculo o se muestra se normaliza a 2 decimales.
    private static decimal Redondear(decimal v) => Math.Round(v, 2, MidpointRounding.AwayFromZero);

    /// <summary>
    /// Perceptions are built in a fixed order and then given their exemptions. The taxable amount
    /// is split into three ISR buckets, deductions are added, and neto is perceptions minus
    /// deductions. A concept whose amount is zero produces no row, while a negative amount still
    /// produces one.
    /// </summary>
    public FiniquitoResultado Calcular(decimal sueldoDiario, decimal salarioDiarioIntegrado, DateTime fechaIngreso, DateTime fechaFiniquito,
        bool liquidacion, decimal diasAguinaldo, decimal diasVacacionesPendientes, decimal diasSalarioPendiente,
        decimal diasAguinaldoPagados = 0m, decimal infonavit = 0m, decimal fonacot = 0m, decimal pensionAlimenticia = 0m,
        decimal otrosDescuentos = 0m, decimal diasSeptimo = 0m, decimal diasVacReportadas = 0m, decimal despensa = 0m,
        decimal otrasPercepciones = 0m,
        decimal sbcImss = 0m, decimal diasCotizadosImss = 0m,
        bool primaAntiguedadSoloLegal = false, decimal primaVacExentaYa = 0m, decimal aguinaldoExentoYa = 0m, decimal separacionUnica = 0m,
        int? diasAntiguedadOverride = null, decimal diasPeriodoIsr = DiasMesIsr)
    {
        // --- Pre-cálculo ---
        // Días de antigüedad completos entre ingreso y finiquito.
        var diasAntig = Math.Max(0, (int)(fechaFiniquito - fechaIngreso).TotalDays);
        // Antiquity in years with two decimals, e.g. 400 days gives 1.10. It is only returned and
        // feeds no calculation.
        decimal diasAntigDecimal = Math.Round(diasAntig / 365m, 2);
        // Whole anniversaries reached. It decides whether the legal rule (liquidación or at least
        // 15 years) allows prima de antigüedad.
        int aniosTrabajados = AniosCumplidos(fechaIngreso, fechaFiniquito);
        // When diasAntiguedadOverride is given, it replaces the day count for exemption years
        // only. The day count shown in the result stays computed from the dates.
        int aniosExencion = AniosExencionIsr(diasAntiguedadOverride ?? diasAntig);
        DateTime inicioDevengado = new DateTime(fechaFiniquito.Year, 1, 1);
        DateTime inicioAguinaldo = fechaIngreso >= inicioDevengado ? fechaIngreso : inicioDevengado;
        // Both ends are counted, so a finiquito on the first day of the year accrues 1 day. The
        // clamp keeps a leap year from passing 365 and gives 0 when the start falls after the
        // finiquito.
        decimal diasDevengados = Math.Clamp((decimal)(fechaFiniquito - inicioAguinaldo).TotalDays + 1m, 0m, 365m);
        decimal sueldoDiarioUsado = sueldoDiario;
        // The SDI falls back to the daily salary when it is zero or negative. Only the 90-day
        // liquidación row uses it.
        decimal sdiUsado = salarioDiarioIntegrado <= 0 ? sueldoDiarioUsado : salarioDiarioIntegrado;
        var conceptos = new List<FiniquitoConcepto>();

        // --- Percepciones ---
        if (diasSalarioPendiente != 0)
        {
            // Pending salary days are paid at the daily salary and are fully taxable.
            decimal imp = Redondear(sueldoDiarioUsado * diasSalarioPendiente);
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_SUELDO, modNombreConcepto1.R_FINIQUITO_SUELDO, modTipoConceptoF.CNC_PERCEPCIÓN, imp, 0m, imp));
        }
        if (diasSeptimo != 0)
        {
            decimal imp = Redondear(sueldoDiarioUsado * diasSeptimo);
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_SEPTIMO, modDN.S_PER_SEPTIMO, modTipoConceptoF.CNC_PERCEPCIÓN, imp, 0m, imp));
        }
        decimal diasAguinaldoPagadosUsados = Math.Max(0m, diasAguinaldoPagados);
        decimal diasDevengadosAguinaldo = Math.Floor(diasDevengados);
        // Paid days are subtracted in days before multiplying, and the result is floored at zero.
        // Example: 15 aguinaldo days, 181 accrued, none paid, salary 300 gives 15×181/365 =
        // 7.43836 days, ×300 = 2231.51.
        decimal aguinaldoTotal = Redondear(Math.Max(0m, diasAguinaldo * diasDevengadosAguinaldo / 365m - diasAguinaldoPagadosUsados) * sueldoDiarioUsado);
        if (aguinaldoTotal != 0)
        {
            // The cap is 30 UMA minus the exemption already used this year. Once that is spent,
            // the whole aguinaldo is taxable.
            decimal exentoCalculado = Math.Max(0m, Redondear(30m * _umaDiaria) - Math.Max(0m, Redondear(aguinaldoExentoYa)));
            decimal exento = Math.Min(aguinaldoTotal, exentoCalculado);
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_AGUINALDO, modNombreConcepto1.R_FINIQUITO_AGUINALDO, modTipoConceptoF.CNC_PERCEPCIÓN, aguinaldoTotal, exento, Redondear(aguinaldoTotal - exento)));
        }
        // Pending vacations are fully taxable; only their prima gets an exemption.
        decimal vacacionesPendientes = Redondear(diasVacacionesPendientes * sueldoDiario);
        if (vacacionesPendientes != 0)
        {
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_VACACIONES_PENDIENTES, modDN.S_PER_VACACIONESPENDIENTES, modTipoConceptoF.CNC_PERCEPCIÓN, vacacionesPendientes, 0m, vacacionesPendientes));
        }
        // The prima is 25 % of the same days, e.g. 10 days at 300 gives 3000 of vacations and 750
        // of prima.
        decimal primaVacacional = Redondear(diasVacacionesPendientes * 0.25m * sueldoDiario);
        if (primaVacacional != 0)
        {
            // The same pattern as aguinaldo: 15 UMA less what was already exempted, never below
            // zero.
            decimal exentoCalculado = Math.Max(0m, Redondear(15m * _umaDiaria) - Math.Max(0m, Redondear(primaVacExentaYa)));
            decimal exento = Math.Min(primaVacacional, exentoCalculado);
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_PRIMA_VACACIONAL, modDN.R_PER_PRIMAVAC, modTipoConceptoF.CNC_PERCEPCIÓN, primaVacacional, exento, Redondear(primaVacacional - exento)));
        }
        // Reported vacation days form their own fully taxable row and carry no prima.
        if (diasVacReportadas != 0)
        {
            decimal imp = Redondear(sueldoDiarioUsado * diasVacReportadas);
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_VACACIONES, modDN.S_PER_VACACIONES, modTipoConceptoF.CNC_PERCEPCIÓN, imp, 0m, imp));
        }
        if (despensa != 0)
        {
            decimal imp = Redondear(despensa);
            // The exemption is 0.4 UMA per day over 30.4 days, so it is a monthly cap whatever the
            // ISR period is. Only the excess is taxable.
            decimal exento = Math.Min(imp, Redondear(0.4m * _umaDiaria * DiasMesIsr));
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_DESPENSA, modDN.S_PER_DESPENSA, modTipoConceptoF.CNC_PERCEPCIÓN, imp, exento, Redondear(imp - exento)));
        }
        if (otrasPercepciones != 0)
        {
            decimal imp = Redondear(otrasPercepciones);
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_OTRAS_PERCEPCIONES, modDN.S_PER_OTRAS, modTipoConceptoF.CNC_PERCEPCIÓN, imp, 0m, imp));
        }
        // I39 accumulates the amounts of the three indemnización-type rows. A nonzero total is
        // what triggers the 90-UMA exemption step.
        decimal I39 = 0m;
        if (liquidacion)
        {
            // Liquidación pays 90 days of SDI. The row starts with no exemption; the pool below
            // assigns it.
            decimal impImss = Redondear(90m * sdiUsado);
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_LIQUIDACION_IMSS, modDN.RET_PER_IMSS, modTipoConceptoF.CNC_PERCEPCIÓN, impImss, 0m, impImss));
            I39 += impImss;
        }
        // A negative separación input is clamped to zero and produces no row.
        decimal separacionUnicaInput = Math.Max(0m, Redondear(separacionUnica));
        if (separacionUnicaInput != 0)
        {
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_SEPARACION, modNombreConcepto1.R_FINIQUITO_SEPARACION, modTipoConceptoF.CNC_PERCEPCIÓN, separacionUnicaInput, 0m, separacionUnicaInput));
            I39 += separacionUnicaInput;
        }
        // With primaAntiguedadSoloLegal false, the prima is always computed; with it true, only
        // for liquidación or at least 15 full years.
        bool usarAntigAnios = liquidacion || aniosTrabajados >= 15;
        bool puedePrimaAntig = primaAntiguedadSoloLegal ? usarAntigAnios : true;
        bool aplicoPrimaAntig = false;
        if (puedePrimaAntig)
        {
        // Capped daily salary, e.g. salary 600 with a minimum wage of 250 gives 500.
        decimal salarioTopado = Math.Min(sueldoDiarioUsado, 2m * _smgDiario);
        // Override days over 365 give fractional years; otherwise AniosPrimaAntiguedad applies its
        // residue rule.
        decimal aniosPrimaAntig = diasAntiguedadOverride.HasValue
            ? diasAntiguedadOverride.Value / 365m
            : AniosPrimaAntiguedad(fechaIngreso, fechaFiniquito);
        // Twelve days per year, e.g. 3.5 years × 12 × 500 = 21000.
        decimal impAntig = Redondear(12m * aniosPrimaAntig * salarioTopado);
        if (impAntig != 0)
        {
            conceptos.Add(new FiniquitoConcepto(modNombreConcepto1.NM_FINIQUITO_PRIMA_ANTIGUEDAD, modDN.RET_PER_ANTIG, modTipoConceptoF.CNC_PERCEPCIÓN, impAntig, 0m, impAntig));
            I39 += impAntig;
            aplicoPrimaAntig = true;
        }
        }
        // True only when the prima was paid outside the legal case. It is only passed to the
        // result.
        bool usarFactorIntegrado = aplicoPrimaAntig && !usarAntigAnios;

        // Exento de indemnizaciones = 90 UMA por año de servicio, repartido en orden.
        if (I39 != 0)
        {
            // A pool of 90 UMA × exemption years is spent in the fixed order below. Example: a
            // pool of 30000 with rows of 27000, 5000 and 4000 exempts 27000, 3000 and 0.
            decimal exentoIsrUd = Redondear(90m * _umaDiaria * aniosExencion);
            foreach (string clave in new[] { modNombreConcepto1.NM_FINIQUITO_LIQUIDACION_IMSS, modNombreConcepto1.NM_FINIQUITO_SEPARACION, modNombreConcepto1.NM_FINIQUITO_PRIMA_ANTIGUEDAD })
            {
                // FindIndex returns the first row with that key; this method adds at most one row
                // per key.
                int idx = conceptos.FindIndex(c => string.Equals(c.Clave, clave, StringComparison.OrdinalIgnoreCase));
                if (idx >= 0)
                {
                    var c = conceptos[idx];
                    decimal exentoRenglon = Math.Min(exentoIsrUd, c.Total);
                    // Rows are records rewritten in place with 'with'. Gravable is recomputed so
                    // that Exento plus Gravable still equals Total.
                    conceptos[idx] = c with { Exento = exentoRenglon, Gravable = Redondear(c.Total - exentoRenglon) };
                    exentoIsrUd = Math.Max(0m, exentoIsrUd - exentoRenglon);
                }
            }
        }
        decimal percepcionTotal = Redondear(conceptos.Where(c => c.Tipo == modTipoConceptoF.CNC_PERCEPCIÓN).Sum(c => c.Total));
        decimal percepcionExento = Redondear(conceptos.Sum(c => c.Exento));
        decimal percepcionGravable = Redondear(conceptos.Sum(c => c.Gravable));
        // The indemnización bucket is taxed below at the effective rate, not through the table.
        decimal percepcionGravableIndemnizacion = Redondear(conceptos.Where(c => string.Equals(c.Clave, modNombreConcepto1.NM_FINIQUITO_LIQUIDACION_IMSS, StringComparison.OrdinalIgnoreCase)
                                                                     || string.Equals(c.Clave, modNombreConcepto1.NM_FINIQUITO_SEPARACION, StringComparison.OrdinalIgnoreCase)
                                                                     || string.Equals(c.Clave, modNombreConcepto1.NM_FINIQUITO_PRIMA_ANTIGUEDAD, StringComparison.OrdinalIgnoreCase))
                                                                 .Sum(c => c.Gravable));
        // The aguinaldo and prima vacacional bucket is taxed below at the marginal rate.
        decimal percepcionGravableAnual = Redondear(conceptos.Where(c => string.Equals(c.Clave, modNombreConcepto1.NM_FINIQUITO_PRIMA_VACACIONAL, StringComparison.OrdinalIgnoreCase)
                                                                     || string.Equals(c.Clave, modNombreConcepto1.NM_FINIQUITO_AGUINALDO, StringComparison.OrdinalIgnoreCase))
                                                                 .Sum(c => c.Gravable));
        // Base ordinaria del ISR = gravado total sin indemnizaciones, aguinaldo ni prima vacacional.
        decimal baseIsr = Redondear(percepcionGravable - percepcionGravableIndemnizacion - percepcionGravableAnual);
        // A nonpositive ISR period falls back to 30.4 days.
        decimal diasPeriodoIncremento = diasPeriodoIsr <= 0 ? DiasMesIsr : diasPeriodoIsr;
        decimal percepcionIsrMensual = 0m;
        if (baseIsr != 0)
        {
            // The base is scaled to a monthly equivalent, the table is applied, and the tax is
            // scaled back. Example: a 15-day base of 6000 becomes 12160 monthly, and its tax is
            // multiplied by 15/30.4.
            decimal incremento = baseIsr / diasPeriodoIncremento * DiasMesIsr;
            percepcionIsrMensual = Redondear(_isrMensual.Calcular(incremento) * diasPeriodoIncremento / DiasMesIsr);
        }

        // The rates are taken from a 30-day monthly salary, not from 30.4 days; a zero salary
        // makes both rates zero.
        decimal sueldoMensual = Redondear(sueldoDiario * 30m);
        decimal tasaMarginalIsr = sueldoMensual > 0m ? _isrMensual.TasaMarginal(sueldoMensual) : 0m;
        decimal gravadoIsrAnual = Redondear(conceptos.Where(c => string.Equals(c.Clave, modNombreConcepto1.NM_FINIQUITO_PRIMA_VACACIONAL, StringComparison.OrdinalIgnoreCase)
                                                                 || string.Equals(c.Clave, modNombreConcepto1.NM_FINIQUITO_AGUINALDO, StringComparison.OrdinalIgnoreCase))
                                                             .Sum(c => c.Gravable));
        decimal isrAnual = gravadoIsrAnual > 0m ? Redondear(gravadoIsrAnual * tasaMarginalIsr) : 0m;
        // Tax on the monthly salary divided by that salary, e.g. 1200 on 9000 gives 0.133333. It
        // is returned rounded to six decimals.
        decimal tasaEfectivaIsr = sueldoMensual > 0m ? _isrMensual.Calcular(sueldoMensual) / sueldoMensual : 0m;
        decimal isrIndemnizacion = percepcionGravableIndemnizacion > 0m ? Redondear(percepcionGravableIndemnizacion * tasaEfectivaIsr) : 0m;
        // The indemnización ISR is folded into the returned monthly ISR, while the aguinaldo and
        // prima ISR stays separate as isrAnual.
        percepcionIsrMensual = Redondear(percepcionIsrMensual + isrIndemnizacion);
        decimal isr = Redondear(percepcionIsrMensual + isrAnual);

        // --- Deducciones ---
        decimal imssObrero = 0m;
        // The worker IMSS share is computed only when both SBC and contributed days are nonzero;
        // only D52_TotalObr is taken from the result.
        if (sbcImss != 0 && diasCotizadosImss != 0)
        {
            var imssCalc = new ImssCalculator().Calcular(sbcImss, diasCotizadosImss, 0m, 0m, _umaDiaria, 0m, ImssOrigen.BaseSbcDiaria);
            imssObrero = imssCalc.D52_TotalObr;
        }
        var deducciones = new List<FiniquitoConcepto>();
        if (isr != 0) deducciones.Add(new FiniquitoConcepto(modDN.RET_ISRMENS, modDN.S_DED_ISR, modTipoConceptoF.CNC_DEDUCCIÓN, isr, 0m, isr));
        if (imssObrero != 0) deducciones.Add(new FiniquitoConcepto(modDN.RET_IMSS, modDN.S_DED_IMSS, modTipoConceptoF.CNC_DEDUCCIÓN, imssObrero, 0m, imssObrero));
        // Negative deduction inputs are clamped to zero and therefore add no row.
        decimal infonavitDeduccion = Math.Max(0m, Redondear(infonavit));
        decimal fonacotDeduccion = Math.Max(0m, Redondear(fonacot));
        decimal pensionDeduccion = Math.Max(0m, Redondear(pensionAlimenticia));
        decimal otrosDeduccion = Math.Max(0m, Redondear(otrosDescuentos));
        if (infonavitDeduccion != 0) deducciones.Add(new FiniquitoConcepto(modDN.S_DED_INFONAVIT, modDN.R_DED_INFONAVIT, modTipoConceptoF.CNC_DEDUCCIÓN, infonavitDeduccion, 0m, infonavitDeduccion));
        if (fonacotDeduccion != 0) deducciones.Add(new FiniquitoConcepto(modDN.S_DED_FONACOT, modDN.S_DED_FONACOT, modTipoConceptoF.CNC_DEDUCCIÓN, fonacotDeduccion, 0m, fonacotDeduccion));
        if (pensionDeduccion != 0) deducciones.Add(new FiniquitoConcepto(modDN.S_DED_ALIMENTICIA, modDN.S_DED_ALIMENTICIA, modTipoConceptoF.CNC_DEDUCCIÓN, pensionDeduccion, 0m, pensionDeduccion));
        if (otrosDeduccion != 0) deducciones.Add(new FiniquitoConcepto(modDN.S_FINIQUITO_OTROS, modDN.S_FINIQUITO_OTROS, modTipoConceptoF.CNC_DEDUCCIÓN, otrosDeduccion, 0m, otrosDeduccion));

        // Nothing clamps the net, so it goes negative when deductions exceed perceptions.
        decimal deduccionesTotal = Redondear(isr + imssObrero + infonavitDeduccion + fonacotDeduccion + pensionDeduccion + otrosDeduccion);
        decimal neto = Redondear(percepcionTotal - deduccionesTotal);
        // The arguments are positional and must follow the order of the FiniquitoResultado
        // constructor.
        return new FiniquitoResultado(diasAntigDecimal, diasAntig, aniosTrabajados, conceptos, deducciones,
            percepcionTotal, percepcionExento, percepcionGravable, isr, imssObrero, deduccionesTotal, neto,
            Math.Round(tasaEfectivaIsr, 6), percepcionIsrMensual, isrAnual, percepcionGravableIndemnizacion, baseIsr, aplicoPrimaAntig,
            usarFactorIntegrado);
    }

    /// <summary>
    /// Anniversaries are counted with AddYears, one loop per year. A finiquito before the hire date
    /// returns 0.
    /// </summary>
    public static int AniosCumplidos(DateTime fechaIngreso, DateTime fechaFiniquito)
    {
        int años = 0;
        while (fechaIngreso.AddYears(años + 1) <= fechaFiniquito) años++;
        return años;
    }

    public static int AniosExencionIsr(int diasAntiguedad)
    {
        if (diasAntiguedad <= 0) return 0;
        // Example: 800 days gives 2 years with a residue of 70. One more year is added only when
        // the residue exceeds modDN.F_FINIQUITO_ANTIG_RESIDUO_UMBRAL.
        int años = diasAntiguedad / 365;
        int residuo = diasAntiguedad - años * 365;
        return años + (residuo > modDN.F_FINIQUITO_ANTIG_RESIDUO_UMBRAL ? 1 : 0);
    }

    // Años que pagan prima de antigüedad, con residuo mayor a 6 días.
    public static decimal AniosPrimaAntiguedad(DateTime fechaIngreso, DateTime fechaFiniquito)
    {
        int años = modTiempos.DatediffY(fechaIngreso, fechaFiniquito);
        DateTime cumple = fechaIngreso.AddYears(años);
        // Days since the last anniversary are counted inclusively. Example: 3 years and 182 more
        // days gives 183, which returns 3 + 183/365 = 3.5014.
        int dias = Math.Max(0, (int)(fechaFiniquito - cumple).TotalDays) + 1;
        if (dias > 6) return años + (dias / 365m);
        return años;
    }

    /// <summary>
    /// Days of the LFT table (<see cref="VacacionesLft.Dias"/>): 12, 14, 20 and 22 for 1, 2, 5
    /// and 10 years.
    /// </summary>
    public static decimal DiasVacacionesLft(int aniosCompletos) => VacacionesLft.Dias(aniosCompletos);

    public static decimal VacacionesProporcionalesLft(DateTime fechaIngreso, DateTime fechaFiniquito)
    {
        if (fechaFiniquito < fechaIngreso) return 0m;
        int años = modTiempos.DatediffY(fechaIngreso, fechaFiniquito);
        DateTime inicio = fechaIngreso.AddYears(años);
        decimal diasExtra = Math.Clamp((decimal)(fechaFiniquito - inicio).TotalDays, 0m, 365m);
        // The entitlement of the year in progress is prorated over the days since the last
        // anniversary. Example: 2 full years and 100 days gives the third year's 16 days ×
        // 100/365 = 4.38.
        return Math.Round(DiasVacacionesLft(años + 1) * diasExtra / 365m, 2, MidpointRounding.AwayFromZero);
    }

    public static decimal VacacionesDevengadasLft(DateTime fechaIngreso, DateTime fechaFiniquito)
    {
        if (fechaFiniquito < fechaIngreso) return 0m;
        int años = modTiempos.DatediffY(fechaIngreso, fechaFiniquito);
        // A full year's quota is added only after at least one anniversary. With 2 years and 100
        // days: 14 + 4.38 = 18.38.
        decimal cuotaCompleta = años >= 1 ? DiasVacacionesLft(años) : 0m;
        decimal proporcional = VacacionesProporcionalesLft(fechaIngreso, fechaFiniquito);
        return Math.Round(cuotaCompleta + proporcional, 2, MidpointRounding.AwayFromZero);
    }
}
