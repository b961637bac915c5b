/*
 * Turns a housing-loan setting into a deduction for a number of days. Calcular derives a monthly
 * amount from the chosen scheme, multiplies it by the days and rounds to cents, and for
 * minimum-wage workers caps it at twenty percent of SBC over the same days. FactorPorcReducido is
 * a separate static lookup from a fixed table; Calcular never calls it, so callers decide whether
 * to pass its result in as the factor.
 */
namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Calculadora del descuento de crédito INFONAVIT.
/// </summary>
/// <remarks>
/// Modos soportados:
/// <list type="bullet">
///   <item><c>Porcentaje</c>: el monto mensual = <c>Factor × SBC</c>.</item>
///   <item><c>CuotaFija</c>: <c>Factor</c> es el monto bimestral; el mensual
///         es <c>Factor × 2 / DiasBimestre</c>.</item>
///   <item><c>FactorDescuento</c>: el mensual es <c>Factor × UMI × 2 / DiasBimestre</c>.</item>
/// </list>
/// </remarks>
public sealed class InfonavitCalculator
{
    /// <summary>
    /// Tabla de factores reducidos — 18 filas (6 rangos × 3 factores nominales).
    /// Cada fila: (RangoMin, RangoMax, FactorNominal, FactorReducido).
    /// </summary>
    private static readonly (decimal RangoMin, decimal RangoMax, decimal FactorNominal, decimal FactorReducido)[] FactoresReducidos =
    {
        (1.0m, 3.5m, 0.1002m, 0.0134m),
        (1.0m, 3.5m, 0.1000m, 0.0133m),
        (1.0m, 3.5m, 0.0950m, 0.0130m),
        (3.6m, 5.5m, 0.1002m, 0.0252m),
        (3.6m, 5.5m, 0.1000m, 0.0250m),
        (3.6m, 5.5m, 0.0950m, 0.0248m),
        (5.6m, 9999m, 0.1002m, 0.0504m),
        (5.6m, 9999m, 0.1000m, 0.0502m),
        (5.6m, 9999m, 0.0950m, 0.0501m),
        (0.7m, 1.0m, 0.1002m, 0.0331m),
        (0.7m, 1.0m, 0.1000m, 0.0327m),
        (0.7m, 1.0m, 0.0950m, 0.0322m),
        (0.9m, 1.0m, 0.1002m, 0.1002m),
        (0.9m, 1.0m, 0.1000m, 0.1000m),
        (0.9m, 1.0m, 0.0950m, 0.0950m),
        (1.0m, 9999m, 0.1002m, 0.1002m),
        (1.0m, 9999m, 0.1000m, 0.1000m),
        (1.0m, 9999m, 0.0950m, 0.0950m),
    };

    /// <summary>
    /// Calcula el descuento INFONAVIT bajo el modo solicitado y aplica el cap
    /// de salario mínimo si corresponde.
    /// </summary>
    public InfonavitResult Calcular(
        ModoInfonavit modo,
        decimal factor,
        decimal sbc,
        decimal diasInfonavit,
        decimal diasBimestre = 60m,
        decimal umi = 0m,
        bool esSalarioMinimo = false)
    {
        // An unknown mode yields zero, and a non-positive diasBimestre makes both bimonthly
        // schemes zero instead of dividing by zero; for example, CuotaFija with factor 1200 and 60
        // days gives 1200 × 2 / 60 = 40.
        decimal infonavitMensual = modo switch {
            ModoInfonavit.Porcentaje => factor * sbc,
            ModoInfonavit.CuotaFija => diasBimestre > 0m ? (factor * 2m) / diasBimestre : 0m,
            ModoInfonavit.FactorDescuento => diasBimestre > 0m ? ((factor * umi) * 2m) / diasBimestre : 0m,
            _ => 0m
        };
        // Rounds to cents away from zero after multiplying by the days; for example, Porcentaje
        // with factor 0.25 and SBC 300 gives 75 a month, and 30 days give 2250.
        decimal infonavitDiario = Round2(infonavitMensual * diasInfonavit);

        bool capApplied = false;
        if (esSalarioMinimo && sbc > 0m)
        {
            // Continuing the example, 0.20 × 300 × 30 = 1800, so the 2250 above is replaced by
            // 1800 and the result reports that the cap was applied.
            decimal cap = Round2((0.20m * sbc) * diasInfonavit);
            if (infonavitDiario > cap)
            {
                infonavitDiario = cap;
                capApplied = true;
            }
        }

        return new InfonavitResult(infonavitDiario, infonavitMensual, capApplied);
    }

    /// <summary>
    /// Busca el rango que contiene <paramref name="vecesUma"/> y cuyo factor nominal coincide
    /// con <paramref name="factorNominal"/>; si lo encuentra retorna el factor reducido,
    /// en otro caso retorna el factor original sin tocar.
    /// </summary>
    public static decimal FactorPorcReducido(decimal vecesUma, decimal factorNominal)
    {
        // Rows are checked in declaration order and the first match wins, which matters because
        // ranges overlap: vecesUma 1.0 with factor 0.1002 hits the first row and returns 0.0134,
        // never a later row.
        foreach (var iter in FactoresReducidos)
        {
            if (vecesUma >= iter.RangoMin && vecesUma <= iter.RangoMax)
            {
                // Coincidencia del factor nominal con tolerancia mínima.
                if (Math.Abs(factorNominal - iter.FactorNominal) < 0.0001m)
                {
                    return iter.FactorReducido;
                }
            }
        }
        // A factor outside the tolerance of all three listed nominals, or a vecesUma below 0.7,
        // comes back unchanged; the closing rows map each nominal to itself, so a value such as
        // 3.55 is also unchanged.
        return factorNominal;
    }

    // Redondeo a 2 decimales con AwayFromZero.
    private static decimal Round2(decimal v) => Math.Round(v, 2, MidpointRounding.AwayFromZero);
}
