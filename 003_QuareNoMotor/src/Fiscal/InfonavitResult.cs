/*
 * Holds a housing-credit amortization result: a period amount, a daily amount and a flag.
 */
namespace QuareNo.Motor.Fiscal
{
    public readonly record struct InfonavitResult(
        decimal Amortizacion,
        decimal AmortizacionDiaria,
        bool TopadoSalarioMinimo
    );
}
