/*
 * Collects pay lines tagged P, D, T or N in insertion order; CalcularNeto derives net pay, which
 * AgregarNeto stores and appends.
 */
namespace QuareNo.Motor.Modelo;

/// <summary>
/// Recibo del motor: conceptos calculados y neto.
/// </summary>
public sealed class Recibo
{
    public List<ConceptoCalculado> Conceptos { get; } = [];
    public decimal Neto { get; set; }

    public void Percepcion(int num, string desc, decimal importe)
        => Conceptos.Add(new ConceptoCalculado("P", num, desc, importe, true));

    /// <summary>
    /// Only deductions may opt out of net; earnings always count, employer lines never.
    /// </summary>
    public void Deduccion(int num, string desc, decimal importe, bool tipoSat = false)
        => Conceptos.Add(new ConceptoCalculado("D", num, desc, importe, tipoSat));

    public void Patronal(int num, string desc, decimal importe)
        => Conceptos.Add(new ConceptoCalculado("T", num, desc, importe, false));

    /// <summary>
    /// Stores the given value unchecked; each call appends another N line.
    /// </summary>
    public void AgregarNeto(decimal neto)
    {
        Neto = neto;
        Conceptos.Add(new ConceptoCalculado("N", 0, "NETO", neto, false));
    }

    /// <summary>
    /// T and N lines are filtered out of both sums.
    /// </summary>
    public decimal CalcularNeto()
    {
        decimal totalPercepciones = Conceptos
            .Where(c => c.Tipo == "P" && c.AfectaNeto)
            .Sum(c => c.Importe);
        decimal totalDeducciones = Conceptos
            .Where(c => c.Tipo == "D" && c.AfectaNeto)
            .Sum(c => c.Importe);
        // Halves round away from zero: 1000 - 0.005 = 999.995 gives 1000.00.
        return decimal.Round(totalPercepciones - totalDeducciones, 2, MidpointRounding.AwayFromZero);
    }
}
