/*
 * Builds one employee's pay receipt from a ContextoCalculo in a single pass. It adds base pay,
 * worker IMSS contributions, the caller's precomputed ISR and subsidy (negated), then at most one
 * Infonavit line, optional savings and the employer contributions. Net is computed and added last.
 * The two calculators are created once per engine and reused on every call.
 */
using QuareNo.Motor.Fiscal;
using QuareNo.Motor.Modelo;

namespace QuareNo.Motor;

public sealed class MotorNomina
{
    private readonly ImssCalculator _imss = new();
    private readonly InfonavitCalculator _infoCalc = new();

    public Recibo CalcularRecibo(ContextoCalculo c)
    {
        var recibo = new Recibo();
        // Every amount the engine derives itself goes through q, which rounds half away from zero
        // to two decimals: 12.345 becomes 12.35 and -12.345 becomes -12.35.
        var q = (decimal d) => Math.Round(d, 2, MidpointRounding.AwayFromZero);

        // ── Percepciones base (E1 sueldo + E3 septimo) ──
        var E1 = q(c.SueldoDiario * c.DiasPago);
        // The int count of séptimos multiplies the daily wage directly: a wage of 300 with
        // DiasPago 7 and Septimos 1 gives E1 2100.00 and E3 300.00.
        var E3 = q(c.SueldoDiario * (c.Septimos));
        recibo.Percepcion(1, Conceptos.E1Sueldo, E1);
        recibo.Percepcion(3, Conceptos.E3Septimos, E3);

        // Only E1 and E3 feed base_, and base_ is used only for state payroll tax, so the ISN base
        // never includes any other line.
        var base_ = E1 + E3;

        // ── Tasas SAT 2026: si usuario no manda cesantía, resolver por fecha/zona ──
        var tasas = c.TasasImss;
        // The table is chosen from the date and border zone only when the given rates have none
        // and a period date exists. The with expression builds a new value, so c.TasasImss itself
        // is left unchanged.
        if (tasas.CesantiaTabla is null && c.FechaPeriodo is { } fp)
            tasas = tasas with { CesantiaTabla = CesantiaPatronal.Vigente(fp, c.ZonaFrontera) };

        // A single IMSS call yields both the worker amounts deducted below and the employer
        // amounts recorded further down.
        var imss = _imss.Calcular(
            c.Sbc, c.DiasCotizadas, c.DiasAusencia, c.DiasIncapacidad,
            c.Uma, c.PrimaRiesgo, tasas);

        // ── Deducciones obrero IMSS ──
        recibo.Deduccion(5, Conceptos.D5_InvVidaObr, imss.D5_InvVidaObr, tipoSat: true);
        recibo.Deduccion(6, Conceptos.D6_CesantiaObr, imss.D6_CesantiaObr, tipoSat: true);
        recibo.Deduccion((int)ConceptoCfdi.EnfMatObrero, Conceptos.D11_EnfMatObr, imss.D11_EnfMatObr, tipoSat: true);
        // The worker total goes on its own line beside its parts, and this is the only IMSS
        // deduction passed without tipoSat.
        recibo.Deduccion((int)ConceptoCfdi.CuotasIMSS, Conceptos.TotalImssObr, imss.D52_TotalObr);

        // ── ISR ──
        recibo.Deduccion((int)ConceptoCfdi.ISR, Conceptos.D2_Isr, c.Isr, tipoSat: true);

        // ── Subsidio ──
        // The ISR line is the gross tax; the applied subsidy goes in as a negative deduction, so
        // net loses only ISR less subsidy: 166.92 − 124.99 = 41.93.
        recibo.Deduccion(32, Conceptos.P14_Subsidio, -c.Subsidio, tipoSat: true);

        // ── Infonavit ──
        if (c.Infonavit is { } cred)
        {
            var info = _infoCalc.Calcular(cred.Modo, cred.Factor, c.Sbc, cred.DiasInfonavit, cred.DiasBimestre, cred.Umi, cred.EsSalarioMinimo);
            // A zero amortization adds no Infonavit line at all.
            if (info.Amortizacion != 0m)
            {
                var (codigoSat, etiqueta) = cred.Modo switch
                {
                    ModoInfonavit.Porcentaje => ((int)ConceptoCfdi.InfonavitPct, Conceptos.Dinf_Amort),
                    ModoInfonavit.CuotaFija => ((int)ConceptoCfdi.InfonavitCuotaFija, Conceptos.DinfCuotaFija),
                    ModoInfonavit.FactorDescuento => ((int)ConceptoCfdi.InfonavitFactor, Conceptos.DinfFactor),
                    _ => ((int)ConceptoCfdi.InfonavitPct, Conceptos.Dinf_Amort),
                };
                recibo.Deduccion(codigoSat, etiqueta, info.Amortizacion, tipoSat: true);
            }
        }
        else if (c.InfonavitValorPorc != 0m)
        {
            // The legacy percentage path runs only when no credit is set. For example, 600 × 7
            // cotized days / 60 gives 70.00.
            recibo.Deduccion((int)ConceptoCfdi.InfonavitPct, Conceptos.Dinf_Amort, q(c.InfonavitValorPorc * c.DiasCotizadas / 60m), tipoSat: true);
        }

        // ── Ahorro informativo (no resta neto) ──
        if (c.AhorroInformativo != 0m)
            recibo.Deduccion((int)ConceptoCfdi.OtrasDeducciones, Conceptos.D21_Ahorro, c.AhorroInformativo);

        // ── Obligaciones patronales para el par líquido-cuota ──
        recibo.Patronal(5, Conceptos.O5_InvVidaPat, imss.O5_InvVidaPat);
        recibo.Patronal(6, Conceptos.O6_CesantiaPat, imss.O6_CesantiaPat);
        recibo.Patronal(7, Conceptos.O7_EnfMatPat, imss.O7_EnfMatPat);
        recibo.Patronal((int)ConceptoCfdi.RetiroPatronal, Conceptos.O89_Retiro, imss.O89_Retiro);
        recibo.Patronal((int)ConceptoCfdi.AportRiesgo, Conceptos.O93_Riesgo, imss.O93_Riesgo);
        recibo.Patronal((int)ConceptoCfdi.Guarderia, Conceptos.O98_Guarderia, imss.O98_Guarderia);
        recibo.Patronal((int)ConceptoCfdi.Infonavit, Conceptos.O97_Infonavit, imss.O97_Infonavit);
        // ISN is base_ times the state rate: 2400 × 0.03 = 72.00.
        recibo.Patronal((int)ConceptoCfdi.ISNPatronal, Conceptos.O13_Isn, q(base_ * c.TasaIsn));

        // This comes after every other line so that net is computed from all of them.
        recibo.AgregarNeto(recibo.CalcularNeto());
        return recibo;
    }
}

[AttributeUsage(AttributeTargets.Method, AllowMultiple = false, Inherited = false)]
internal sealed class VirtualizeAttribute : Attribute { }
