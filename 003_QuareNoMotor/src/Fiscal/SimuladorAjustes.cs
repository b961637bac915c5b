/*
 * Previews a salary adjustment by running the current taxable income and the adjusted one (floored
 * at zero) through the same IsrCalculator period calculation. It then derives the differences in
 * tax, net pay, payroll tax and employer cost. All amounts pass through R, so deltas come from
 * values already rounded to cents.
 */
namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Resultado de simular un ajuste salarial: gravable, ISR y neto antes y después del ajuste,
/// con el impacto en ISN y en el costo patronal.
/// </summary>
public readonly record struct AjusteResultado(
    decimal GravableAntes, decimal GravableDespues,
    decimal DeltaPercepcion, decimal DeltaDeduccion, decimal DeltaGravable,
    decimal IsrDeducAntes, decimal IsrDeducDespues, decimal DeltaIsr,
    decimal NetoAntes, decimal NetoDespues, decimal DeltaNeto,
    decimal DeltaIsn, decimal DeltaCostoPatron, bool EsEstimado);

public sealed class SimuladorAjustes
{
    private readonly IsrCalculator isr;
    /// <summary>
    /// A default of 0.03m turns a taxable delta of 1000 into 30.00.
    /// </summary>
    private readonly decimal tasaIsn;

    public SimuladorAjustes(IsrCalculator isr, decimal tasaIsn = 0.03m)
    {
        this.isr = isr;
        this.tasaIsn = tasaIsn;
    }

    public AjusteResultado Aplicar(decimal gravableActual, decimal diasPeriodo, bool finMes,
        decimal netoActual, decimal deltaPercepcion, decimal deltaGravable, decimal deltaDeduccion,
        bool esEstimado = false)
    {
        // La gravable nunca baja de cero.
        decimal gravableDespues = decimal.Max(decimal.Zero, gravableActual + deltaGravable);
        // Both calls share diasPeriodo and finMes, so only the taxable base differs between them.
        var antes = isr.CalcularPeriodo(gravableActual, diasPeriodo, finMes);
        var despues = isr.CalcularPeriodo(gravableDespues, diasPeriodo, finMes);

        // Tax is Isr less the applied Subsidio as CalcularPeriodo returns them.
        decimal netoIsrAntes = R(antes.Isr - antes.Subsidio);
        decimal netoIsrDespues = R(despues.Isr - despues.Subsidio);
        decimal deltaIsr = R(netoIsrDespues - netoIsrAntes);

        // ΔNeto = ΔPercepción − ΔDeducción − ΔISR. El ISN se proyecta sobre la ΔGravable.
        decimal deltaNeto = R(deltaPercepcion - deltaDeduccion - deltaIsr);
        decimal deltaIsn = R(deltaGravable * tasaIsn);
        // Deductions and income tax don't enter employer cost.
        decimal deltaCostoPatron = R(deltaPercepcion + deltaIsn);

        return new AjusteResultado(R(gravableActual), R(gravableDespues),
            R(deltaPercepcion), R(deltaDeduccion), R(deltaGravable), netoIsrAntes,
            netoIsrDespues, deltaIsr, R(netoActual), R(netoActual + deltaNeto), deltaNeto,
            deltaIsn, deltaCostoPatron, esEstimado);
    }

    /// <summary>
    /// Halves round away from zero: 0.125 gives 0.13 and -0.125 gives -0.13.
    /// </summary>
    private static decimal R(decimal v) => decimal.Round(v, 2, MidpointRounding.AwayFromZero);
}
