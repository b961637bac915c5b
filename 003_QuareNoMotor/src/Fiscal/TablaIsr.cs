/*
 * Computes monthly tax from a bracketed table as the matching row's fixed fee plus the excess over
 * its lower limit times its percentage. Calcular and TasaMarginal share one row lookup over rows
 * that are sorted at construction.
 */
namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Renglón de la tabla mensual del art. 96 LISR: límite inferior, cuota fija y porcentaje sobre
/// el excedente. Anexo 8 RMF 2026.
/// </summary>
public readonly record struct RenglonIsr(decimal LimiteInferior, decimal CuotaFija, decimal Porcentaje);

/// <summary>
/// Tarifa del art. 96 LISR en base mensualizada: ISR = cuota fija + (base − límite inferior) ×
/// porcentaje sobre el excedente, calculado en el rango que contiene la base.
/// </summary>
public sealed class TablaIsr
{
    private readonly IReadOnlyList<RenglonIsr> renglones;

    public TablaIsr(IEnumerable<RenglonIsr> renglones)
    {
        // Sorting by lower limit keeps the lookup's early break valid even if rows arrive
        // unordered.
        this.renglones = renglones.OrderBy(r => r.LimiteInferior).ToList();
    }

    /// <summary>ISR mensual sobre la base gravable mensualizada.</summary>
    public decimal Calcular(decimal baseMensual)
    {
        var r = EncontrarRenglon(baseMensual);
        decimal excedente = baseMensual - r.LimiteInferior;
        // Percentages are stored as percent, so a base of 10000 falls in the 6332.06 row: 371.84 +
        // 3667.94 × 10.88 / 100 = 770.911872, which is left unrounded.
        return r.CuotaFija + excedente * r.Porcentaje / 100m;
    }

    /// <summary>Tasa marginal del renglón que contiene la base (porcentaje / 100).</summary>
    public decimal TasaMarginal(decimal baseMensual) => EncontrarRenglon(baseMensual).Porcentaje / 100m;

    /// <summary>
    /// Picks the last row whose lower limit is at most the base. A base below the first limit, such
    /// as zero, gets the first row and a negative excess, and an empty table throws.
    /// </summary>
    private RenglonIsr EncontrarRenglon(decimal baseMensual)
    {
        var seleccionado = renglones[0];
        foreach (var r in renglones)
        {
            if (r.LimiteInferior > baseMensual) break;
            seleccionado = r;
        }
        return seleccionado;
    }

    /// <summary>
    /// Tarifa mensual del art. 96 LISR vigente desde el 1 de enero de 2026 (Anexo 8 RMF 2026).
    /// </summary>
    public static TablaIsr Mensual2026() => new(new[]
    {
        new RenglonIsr(0.01m, 0.00m, 1.92m),
        new RenglonIsr(746.05m, 14.32m, 6.40m),
        new RenglonIsr(6332.06m, 371.84m, 10.88m),
        new RenglonIsr(11128.01m, 893.63m, 16.00m),
        new RenglonIsr(13152.77m, 1182.88m, 17.92m),
        new RenglonIsr(31217.08m, 4648.81m, 21.36m),
        new RenglonIsr(34920.22m, 5447.02m, 23.52m),
        new RenglonIsr(73371.99m, 14339.51m, 30.00m),
        new RenglonIsr(91552.81m, 19832.05m, 32.00m),
        new RenglonIsr(131906.27m, 33800.20m, 34.00m),
        new RenglonIsr(403910.42m, 132190.64m, 35.00m)
    });
}
