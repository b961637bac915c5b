/*
 * Computes income tax withheld for a pay period. It scales the period's taxable amount to a month
 * with the 30.4 factor, applies the injected TablaIsr tariff, and scales the tax back to the
 * period's days. CalcularPeriodo builds on CalcularD41 and, for month-end periods whose monthly
 * income is within the cap, subtracts a subsidy prorated from the monthly amount over 30 days.
 * Instance state is set once in the constructor and only read afterwards.
 */
namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Calculadora del ISR del trabajador con <c>Factor = 30.4</c> y subsidio mensual.
/// </summary>
/// <remarks>
/// Algoritmo:
/// <list type="number">
///   <item><c>D21 = GravablePeriodo / DiasPeriodo</c> (ISR diario).</item>
///   <item><c>D23 = D21 × Factor</c> (ISR mensualizado).</item>
///   <item><c>D31 = tabla.Calcular(D23)</c> (ISR mensual financiero).</item>
///   <item><c>D41 = D31 × DiasPeriodo / Factor</c> (ISR del periodo sin subsidio).</item>
///   <item><c>D43 = SubsidioMensual / 30 × DiasPeriodo</c> si <c>FinMes</c> y <c>D23 &lt;= TopeSubsidio</c>, en otro caso 0.</item>
///   <item><c>D46 = MIN(D41, D43)</c> (Cálculo del subsidio a aplicar).</item>
///   <item><c>D49 = IF(Gravable &lt;= 0, 0, D41 - D46)</c>.</item>
/// </list>
/// </remarks>
public sealed class IsrCalculator
{
    private readonly TablaIsr tarifa;

    /// <summary>Monto mensual de subsidio.</summary>
    private readonly decimal subsidioMensual;

    /// <summary>Tope del subsidio.</summary>
    private readonly decimal topeSubsidio;

    /// <summary>Construye la calculadora con la tarifa SAT que se quiere aplicar.</summary>
    public IsrCalculator(TablaIsr tarifa, decimal subsidioMensual = 535.65m, decimal topeSubsidio = 11_492.67m)
    {
        this.tarifa = tarifa;
        this.subsidioMensual = subsidioMensual;
        this.topeSubsidio = topeSubsidio;
    }

    /// <summary>
    /// Calcula D41, el ISR del periodo sin subsidio.
    /// </summary>
    public decimal CalcularD41(decimal gravablePeriodo, decimal diasPeriodo)
    {
        // Non-positive income or days return zero before any division, so CalcularPeriodo needs no
        // guard of its own for D41.
        if (gravablePeriodo <= 0m || diasPeriodo <= 0m)
        {
            return 0m;
        }

        // For example, 1500 taxable over 15 days is 100 a day, or 3040 a month, and the tariff is
        // applied to that figure.
        decimal d23 = Mensualizado(gravablePeriodo, diasPeriodo);
        // The monthly tax is scaled by days over 30.4 and rounded to cents away from zero, so a
        // 15-day period gets 15/30.4 of the tariff result.
        return Round2((tarifa.Calcular(d23) * diasPeriodo) / Factor);
    }

    /// <summary>D23: el gravable del periodo llevado a un mes (diario × Factor).</summary>
    private static decimal Mensualizado(decimal gravablePeriodo, decimal diasPeriodo) => (gravablePeriodo / diasPeriodo) * Factor;

    /// <summary>
    /// Calcula el bloque completo del ISR con sus partidas D41/D43/D46/D49.
    /// </summary>
    public ResultadoIsr CalcularPeriodo(decimal gravablePeriodo, decimal diasPeriodo, bool finMes)
    {
        decimal d41 = CalcularD41(gravablePeriodo, diasPeriodo);
        // With the default 535.65 and 15 days, this is 17.855 × 15 = 267.825, rounded to 267.83;
        // periods that do not end a month, or whose income brought to a month (D23) is above the
        // cap, get none.
        decimal d43 = finMes && diasPeriodo > 0m && Mensualizado(gravablePeriodo, diasPeriodo) <= topeSubsidio
            ? Round2((subsidioMensual / 30m) * diasPeriodo)
            : 0m;
        // The applied subsidy never exceeds the tax: with a tax of 200 and 267.83 available, 200
        // is applied.
        decimal d46 = Math.Min(d41, d43);
        decimal d49 = gravablePeriodo <= 0m
            ? 0m
            : Round2(d41 - d46);

        return new ResultadoIsr(d41, d46, d49);
    }

    // Redondeo a 2 decimales con AwayFromZero.
    private static decimal Round2(decimal v) => Math.Round(v, 2, MidpointRounding.AwayFromZero);

    /// <summary>Factor de mensualización (días promedio por mes).</summary>
    private const decimal Factor = 30.4m;
}

/// <summary>
/// Resultado de <see cref="IsrCalculator.CalcularPeriodo"/>.
/// </summary>
/// <param name="Isr">D41 — ISR del periodo (monto bruto antes de subsidio).</param>
/// <param name="Subsidio">D46 — Subsidio aplicado al trabajador.</param>
/// <param name="IsrNeto">D49 — ISR neto a retener.</param>
public readonly record struct ResultadoIsr(decimal Isr, decimal Subsidio, decimal IsrNeto)
{
    /// <inheritdoc />
    public override string ToString() => $"ISR={Isr}, Subsidio={Subsidio}, IsrNeto={IsrNeto}";
}
