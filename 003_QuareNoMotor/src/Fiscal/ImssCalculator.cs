/*
 * Computes employee and employer social-security amounts for one period from an integrated daily
 * base, the period's day counts, the daily UMA, an employer risk premium and a TasasImss rate set.
 * Each amount is a daily base times a day count times a rate, rounded to two decimals. Two day
 * counts drive it: quoted days minus incapacity, and that figure plus absence days for the
 * sickness/maternity branch. The employee amounts are computed only when net days are positive;
 * the employer amounts are always computed.
 */
using System;

namespace QuareNo.Motor.Fiscal
{
    /// <summary>
    /// D11_EnfMatObr and O7_EnfMatPat are sums of separately rounded parts. D52_TotalObr is the
    /// rounded sum of the three employee amounts.
    /// </summary>
    public readonly record struct ImssResult(
        // Aportaciones del trabajador
        decimal D5_InvVidaObr,
        decimal D6_CesantiaObr,
        decimal D11_EnfMatObr,
        decimal D52_TotalObr,
        // Aportaciones patronales
        decimal O5_InvVidaPat,
        decimal O6_CesantiaPat,
        decimal O7_EnfMatPat,
        decimal O89_Retiro,
        decimal O93_Riesgo,
        decimal O97_Infonavit,
        decimal O98_Guarderia
    );

    /// <summary>
    /// Calculo de aportaciones IMSS: cada cuota = % (trabajador y patronal)
    /// sobre el Salario Base de Cotizacion integrado por los dias cotizados.
    /// </summary>
    public sealed class ImssCalculator
    {
        /// <summary>
        /// Calcula las cuotas IMSS a partir de:
        /// - sbc: Salario Base de Cotizacion integrado (SBC)
        /// - diasCotizadas, diasAusencia, diasIncapacidad: dias del periodo
        /// - umaDiaria: UMA vigente
        /// - primaRiesgo: prima de riesgo del patron (decimal, ej. 0.0054309)
        /// - t: tasas vigentes; la tasa patronal de cesantia se toma de
        ///      CesantiaTabla segun el SBC cuando existe.
        /// </summary>
        public ImssResult Calcular(
            decimal sbc,
            decimal diasCotizadas,
            decimal diasAusencia,
            decimal diasIncapacidad,
            decimal umaDiaria,
            decimal primaRiesgo,
            TasasImss t)
        {
            // Both day counts are floored at zero. For example, 15 quoted days with 2 incapacity
            // days gives 13.
            decimal diasNetos = Math.Max(diasCotizadas - diasIncapacidad, 0m);
            // Absence days are added back for this branch only. For example, 15 + 1 − 2 = 14.
            decimal diasEnfMat = Math.Max(diasCotizadas + diasAusencia - diasIncapacidad, 0m);
            // For example, an SBC of 500 with a UMA of 100 gives 500 − 300 = 200. An SBC at or
            // below 3 UMA gives zero.
            decimal excedenteSbc = Math.Max(sbc - 3m * umaDiaria, 0m); // SBC por encima de 3 UMA
            decimal baseCotizada = sbc * diasNetos;
            decimal baseEnfMat = sbc * diasEnfMat;

            // Cuotas obreras
            decimal d5_invVida = 0m, d6_cesantia = 0m, d11 = 0m, totalObrero = 0m;
            // With zero net days, every employee amount stays zero even when diasEnfMat is
            // positive.
            if (diasNetos > 0m)
            {
                d5_invVida = Redondear2(baseCotizada * t.InvVidaObr);
                d6_cesantia = Redondear2(baseCotizada * t.CesantiaObr);
                // The excess part uses the sickness day count, not diasNetos.
                decimal d10_excedenteObr = Redondear2(excedenteSbc * diasEnfMat * t.EnfMatExcedenteObr);
                decimal prestDineroObr   = Redondear2(baseEnfMat * t.EnfMatPrestDineroObr);
                decimal d9_gastosMedObr  = Redondear2(baseEnfMat * t.EnfMatGastosMedObr);
                d11 = d10_excedenteObr + prestDineroObr + d9_gastosMedObr;
                totalObrero = Redondear2(d5_invVida + d6_cesantia + d11);
            }

            // Cuotas patronales
            decimal o5_invVidaPat    = Redondear2(baseCotizada * t.InvVidaPat);
            // When a table is present, its rate is looked up by SBC; otherwise the flat
            // CesantiaPat is used.
            decimal cesantiaPat      = t.CesantiaTabla?.Tasa(sbc) ?? t.CesantiaPat;
            decimal o6_cesantiaPat   = Redondear2(baseCotizada * cesantiaPat);
            // This fixed quota is based on UMA, not SBC. For example, UMA 100 × rate 0.204 × 14
            // days = 285.60.
            decimal o8_cuotaFijaPat  = Redondear2(umaDiaria * t.EnfMatCuotaFijaUma * diasEnfMat);
            decimal o9_excedenteTech = Redondear2(excedenteSbc * diasEnfMat * t.EnfMatExcedentePat);
            decimal prestDineroPat   = Redondear2(baseEnfMat * t.EnfMatPrestDineroPat);
            decimal gastosMedPat     = Redondear2(baseEnfMat * t.EnfMatGastosMedPat);
            // The four parts are each rounded already, and the sum is not rounded again.
            decimal o7 = o8_cuotaFijaPat + o9_excedenteTech + prestDineroPat + gastosMedPat;

            decimal o89_retiro   = Redondear2(baseCotizada * t.RetiroPat);
            // primaRiesgo is applied as a fraction of the net-day base, like the rates from t.
            decimal o93_riesgo   = Redondear2(baseCotizada * primaRiesgo);
            decimal o98_guarderia= Redondear2(baseCotizada * t.GuarderiaPat);
            decimal o97_infonavit= Redondear2(baseCotizada * t.InfonavitPat);

            return new ImssResult(
                D5_InvVidaObr:   d5_invVida,
                D6_CesantiaObr:  d6_cesantia,
                D11_EnfMatObr:   d11,
                D52_TotalObr:    totalObrero,
                O5_InvVidaPat:   o5_invVidaPat,
                O6_CesantiaPat:  o6_cesantiaPat,
                O7_EnfMatPat:    o7,
                O89_Retiro:      o89_retiro,
                O93_Riesgo:      o93_riesgo,
                O97_Infonavit:   o97_infonavit,
                O98_Guarderia:   o98_guarderia
            );
        }

        private static decimal Redondear2(decimal v) =>
            Math.Round(v, 2, MidpointRounding.AwayFromZero);
    }
}
